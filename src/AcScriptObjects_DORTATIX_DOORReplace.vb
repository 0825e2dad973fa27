' Replaces every matching block reference in the active drawing with an instance of another block,
' carrying over placement, mapped attribute values and a fixed set of dynamic property values. The
' public properties form a property-grid configuration that executeFunction reads through their
' backing fields. executeFunction does all its work inside one transaction under a document lock.
' It gathers the old references, then inserts and adjusts one new reference for each old one,
' optionally erases the old one, and commits only after the loop. Any exception is reported and
' the uncommitted transaction is disposed, so a failure midway discards every change made so far.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Autodesk
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports System.ComponentModel
Imports System.Drawing.Design

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

<Serializable()>
Public Class AcScriptObjects_DORTATIX_DOORReplace
    Inherits CBoxBase

#Region "AcScriptObjects_DORTATIXReplace"

    ''' <summary>
    ''' Block name to match; used together with pOldLayerName as the filter for both lookups in
    ''' executeFunction.
    ''' </summary>
    Private pOldBlockName As String = ""
    Private pOldLayerName As String = ""
    Private pNewBlockName As String = ""
    ''' <summary>
    ''' Mapping string in the form Old|New;Old|New. Segments without a pipe are skipped, and only
    ''' the first two pipe-separated parts of a segment are used, so the empty default copies no
    ''' attributes.
    ''' </summary>
    Private pAttributes As String = ""
    ''' <summary>
    ''' When not empty, new references are moved onto this layer after insertion; otherwise they
    ''' keep the old reference's layer.
    ''' </summary>
    Private pNewLayer As String = ""
    Private pDeleteOld As Boolean = True
    ''' <summary>
    ''' Zero means each new reference takes the absolute X scale of the reference it replaces; any
    ''' other value is applied by its absolute value to all three axes.
    ''' </summary>
    Private pBlkScale As Double = 0

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Türblöcke ersetzen (DORTATIX)"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return AcScriptItemGroupName & ": " & vbCrLf & "Türblöcke ersetzen (DORTATIX)"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPEC(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return "Türblöcke ersetzen (DORTATIX)"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "DORTATIX,TORTERIO_*"
        End Get
    End Property

    <Browsable(True), DisplayName("Alter Blockname"), Description("Name des zu ersetzenden Blockes"), Category("Function-Details")>
    Public Property OldBlockName As String
        Get
            Return pOldBlockName
        End Get
        Set(value As String)
            pOldBlockName = value
        End Set
    End Property

    <Browsable(True), DisplayName("Alter Layername"), Description("Layer auf dem der alte Block liegt"), Category("Function-Details")>
    Public Property OldLayerName As String
        Get
            Return pOldLayerName
        End Get
        Set(value As String)
            pOldLayerName = value
        End Set
    End Property

    <Browsable(True), DisplayName("Neuer Blockname"), Description("Name des ein zu setzenden Blockes(Muss in der Zeichnung vorhanden sein)"), Category("Function-Details")>
    Public Property NewBlockName As String
        Get
            Return pNewBlockName
        End Get
        Set(value As String)
            pNewBlockName = value
        End Set
    End Property

    <Browsable(True), DisplayName("Zu ersetzende Attribute"), Description("Altes Attribut|Neues Attribut;..."), Category("Function-Details")>
    Public Property Attributes As String
        Get
            Return pAttributes
        End Get
        Set(value As String)
            pAttributes = value
        End Set
    End Property

    <Browsable(True), DisplayName("Neuer Layer des Blocks"), Description("Layer auf den der neue Block gelegt werden soll"), Category("Function-Details")>
    Public Property NewLayer As String
        Get
            Return pNewLayer
        End Get
        Set(value As String)
            pNewLayer = value
        End Set
    End Property

    <Browsable(True), DisplayName("Alten Block löschen"), Description("Sollen ersetzte Blöcke gelöscht werden"), Category("Function-Details")>
    Public Property DeleteOld As Boolean
        Get
            Return pDeleteOld
        End Get
        Set(value As Boolean)
            pDeleteOld = value
        End Set
    End Property

    <Browsable(True), DisplayName("Skalierung des neuen Blockes"), Description("Welche Skalierung soll der neue Block bekommen"), Category("Function-Details")>
    Public Property BlkScale As Double
        Get
            Return pBlkScale
        End Get
        Set(value As Double)
            pBlkScale = value
        End Set
    End Property

    ''' <summary>
    ''' Needs no setup and always returns True, because the Try body cannot fail.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim result As Boolean = False
        Try
            result = True
        Catch ex As System.Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True after a successful commit and False after any exception; the reported count is
    ''' the number of old references processed.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim result As Boolean = True
        Dim tr As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing
        Try
            My.Settings.Save()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            ' Both the transaction and the lock are released in Finally, and Commit is the only
            ' path that keeps changes.
            docLock = AcadDoc.LockDocument()
            Dim db As Database = AcadDoc.Database
            ' The target layer is ensured before any reference is moved onto it inside the loop.
            CBoxToolsCAD.createLayer(tr, db, pNewLayer, False)
            Dim ed As Editor = AcadDoc.Editor
            Dim ss As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, pOldBlockName, pOldLayerName, True, False, "")
            Dim objs As DBObjectCollection = Nothing
            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                objs = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, tr, OpenMode.ForWrite)
            Else
                ed = AcadDoc.Editor
                Dim ids As ObjectIdCollection = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(ed, tr, pOldBlockName, pOldLayerName, True, False, "")
                If ids IsNot Nothing AndAlso ids.Count > 0 Then
                    objs = New DBObjectCollection()
                    For Each id As ObjectId In ids
                        objs.Add(tr.GetObject(id, OpenMode.ForWrite))
                    Next
                End If
            End If

            Dim count As Integer = 0
            ' With no matches the loop is skipped, the message reports 0, and the transaction
            ' still commits.
            If objs IsNot Nothing AndAlso objs.Count > 0 Then
                Dim attPairs() As String = pAttributes.Split(";".ToCharArray())
                For Each oldRef As BlockReference In objs
                    count += 1
                    ' Quarter-turn offset plus a half turn for references whose X scale is not
                    ' positive. Example: rotation 0 with X scale 1 gives π/2, while X scale -1
                    ' gives 3π/2.
                    Dim rotation As Double = oldRef.Rotation + Math.PI / 2 + If(oldRef.ScaleFactors.X > 0, 0, Math.PI)
                    Dim btr As BlockTableRecord = Nothing
                    ' Inserted at the old position on the old layer with unit scale; the final
                    ' layer and scale are set just after.
                    Dim newId As ObjectId = TORTERIOAcTools.BlockRefInsert(tr, AcadDoc, btr, pNewBlockName, oldRef.Position, oldRef.LayerId, New Scale3d(1, 1, 1), rotation, True, TORTERIOMessaging.MsgTypes.All)
                    Dim newRef As BlockReference = CType(tr.GetObject(newId, OpenMode.ForWrite), BlockReference)
                    If pNewLayer <> "" Then newRef.Layer = pNewLayer
                    newRef.Normal = oldRef.Normal
                    ' The position is assigned again after the normal, so the new reference ends
                    ' up at the old insertion point.
                    newRef.Position = oldRef.Position
                    ' Example: BlkScale -2 gives 2,2,2; with BlkScale 0 and an old X scale of
                    ' -1.5, the result is 1.5 on every axis, and the old Y and Z scales are
                    ' ignored.
                    If pBlkScale <> 0 Then
                        newRef.ScaleFactors = New Scale3d(Math.Abs(pBlkScale), Math.Abs(pBlkScale), Math.Abs(pBlkScale))
                    Else
                        newRef.ScaleFactors = New Scale3d(Math.Abs(oldRef.ScaleFactors.X), Math.Abs(oldRef.ScaleFactors.X), Math.Abs(oldRef.ScaleFactors.X))
                    End If

                    ' Every attribute of the new reference is blanked first, so attributes not
                    ' named in the mapping end up empty rather than keeping their default values.
                    For Each attId As ObjectId In newRef.AttributeCollection
                        Dim att As AttributeReference = CType(tr.GetObject(attId, OpenMode.ForWrite), AttributeReference)
                        att.TextString = ""
                    Next

                    For i As Integer = 0 To attPairs.Length - 1
                        ' For example, the segment A|B reads attribute A from the old reference
                        ' and writes its value to attribute B on the new one.
                        If attPairs(i).Contains("|") Then
                            Dim oldAttName As String = attPairs(i).Split("|"c)(0)
                            Dim newAttName As String = attPairs(i).Split("|"c)(1)
                            TORTERIOAcTools.BlockRefSetAttValue(tr, newRef.AttributeCollection, newAttName, TORTERIOAcTools.BlockRefGetAttValue(tr, oldRef.AttributeCollection, oldAttName), False, False)
                        End If
                    Next

                    ' Six dynamic property values are copied by fixed name from the old reference
                    ' to the new one.
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Abstand", TORTERIOAcTools.BlockRefGetDynamicPropValue(oldRef, "Abstand"), False)
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Lichte Breite", TORTERIOAcTools.BlockRefGetDynamicPropValue(oldRef, "Lichte Breite"), False)
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Abstand1", TORTERIOAcTools.BlockRefGetDynamicPropValue(oldRef, "Abstand1"), False)
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Abstand2", TORTERIOAcTools.BlockRefGetDynamicPropValue(oldRef, "Abstand2"), False)
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Abstand4", TORTERIOAcTools.BlockRefGetDynamicPropValue(oldRef, "Abstand4"), False)
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Mauerstärke", TORTERIOAcTools.BlockRefGetDynamicPropValue(oldRef, "Mauerstärke"), False)

                    ' A mirrored old reference (negative X scale) becomes Links-Rechts value 1,
                    ' otherwise 0. The new reference carries the mirroring only through this
                    ' property, because its scale factors were made positive above.
                    Dim leftRight As Short = 0
                    If oldRef.ScaleFactors.X < 0 Then leftRight = 1
                    TORTERIOAcTools.BlockRefSetDynamicPropValue(newRef, "Links-Rechts", leftRight, False)

                    ' Erasing happens only after every value has been read from the old reference.
                    If pDeleteOld Then oldRef.Erase()
                Next
            End If

            AcadDoc.Editor.WriteMessage(pOldBlockName & " - " & CStr(count) & " Blöcke ersetzt.")
            tr.Commit()
            result = True
        Catch ex As System.Exception
            ' Because Commit was not reached, disposing the transaction in Finally discards every
            ' insertion, layer change and erase made before the exception.
            TORTERIOMessaging.MessageAdd2("Error replacing block(s) / Fehler beim ersetzen von Blöcken", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            result = False
        Finally
            If tr IsNot Nothing Then tr.Dispose()
            If docLock IsNot Nothing Then docLock.Dispose()
        End Try
        Return result
    End Function

#End Region

End Class
