' Renames drawing layers from a text mapping file as one scripted step of a CBoxBase-derived tool.
' The overridden properties give a German or English name, description and group, picked by the
' language code. CFGFile holds the mapping file path and is edited through a file-select editor.
' executeFunction checks that path, then reads the file line by line inside one locked
' transaction. For each old;new pair it either renames the layer record or, when a separate target
' layer exists or the rename throws, moves entities to the target through the two SetLayID
' overloads and erases the old layer.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Marked serializable, so the pCFGFile field holding the mapping path is part of the serialized
''' state.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_LayerRenameList

    Inherits TORTERIO.CBox.CBoxBase

#Region "Properties"
#Region "Properties for Customizing Scripting"
#Region "must-have properties"
    ''' <summary>
    ''' This name and AcScriptItemName_DISPLAY are German when LanguageCodeShort begins with "de" in
    ''' any case, and English otherwise; the same test picks the language of every message in the
    ''' class.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layer umbenennen aus CFG-Datei"
            Else
                Return "Rename layer by CFG-file"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The text starts with the group name and a line break, then gives the file syntax; it lists
    ''' ';' and ',' while the parsing in executeFunction also accepts '|'.
    ''' </summary>
    Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Layer umbenennen aus CFG-Datei (normale Textdatei, jede Zeile enthält    <LayernameALT>;<LayernameNEU>  z.B. WAND;A_WAND  ... wobei eines der folgenden Trennzeichen möglich ist: ';' oder ',')"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Rename layer by CFG-file (normal text-file, each line has the syntax of    <LayernameOLD>;<LayernameNEW>  e.g. WALL;A_WALL   ... where as separator has to be ';' or ',')"
            End If
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the integer language code rather than by the short
            ' code used elsewhere.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always enabled; no condition is checked.
            Return True
        End Get
    End Property

#End Region

#Region "optional properties"
    Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Layer umbenennen aus CFG-Datei"
            Else
                Return "Rename layer by CFG-file"
            End If
        End Get
    End Property


    ''' <summary>
    ''' Builds a three-line help text by appending with vbNewLine, using the same language choice as
    ''' the other properties.
    ''' </summary>
    Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sResult As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sResult = "Diese Funktion benennt Layer basierend auf einer Text-Datei um. Die Textdatei enthält die Layernamen alt und neu durch ';' oder durch ',' getrennt."
            sResult &= vbNewLine & "z.B. WAND;A_WAND ==> bedeutet: wenn es einen Layer 'WAND' gibt, dann diesen umbenennen auf 'A_WAND'."
            sResult &= vbNewLine & "Existiert der Ziellayer bereits, werden die Objekte vom alten auf den neuen Layer verschoben"
        Else
            sResult = "This function renames layers according to a CFG-file. This text-file contains lines with old-layer and new-layer, separated by ';' or ','"
            sResult &= vbNewLine & "E.g. WALL;A_WALL ==> if a layer 'WALL' exists it will be renamed to 'A_WALL'."
            sResult &= vbNewLine & "In the case the new layer already exists the objects will all be transferred to that new layer."
        End If
        Return sResult
    End Function
#End Region

#End Region

#End Region

#Region "Methods"
#Region "Methods for Customizing Scripting"
#Region "must-have methods"
    ''' <summary>
    ''' Needs no setup: the Try body only sets True, so the function always returns True and Path is
    ''' not used.
    ''' </summary>
    Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bResult As Boolean = False
        Try
            bResult = True
        Catch ex As Exception
            'do nothing
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Returns False without touching the drawing when a check fails or when an exception escapes
    ''' the processing, and True after a successful commit.
    ''' </summary>
    Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bResult As Boolean = True

        'Check properties first
        If bResult AndAlso String.IsNullOrEmpty(pCFGFile.Trim) Then
            bResult = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "CFG-Datei nicht definiert, Funktion abgebrochen.", True, False, True)
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "CFG-file not defined, function cancelled.", True, False, True)
            End If
        End If
        ' Each check runs only while bResult is still True, so only the first failing check sends
        ' a message.
        If bResult Then
            ' The test takes the last four characters upper-cased, so 'map.cfg' passes while
            ' 'map.config', or a name shorter than four characters, is rejected.
            Select Case Right(pCFGFile, 4).ToUpper
                Case ".CFG", ".TXT", ".CSV"
                    'OK
                Case Else
                    bResult = False
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "CFG-Datei ist ungültig (muss CFG oder TXT oder CSV sein), Funktion abgebrochen.", True, False, True)
                    Else
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "CFG-file is invalid (type has to be CFG or TXT or CSV), function cancelled.", True, False, True)
                    End If
            End Select
        End If
        If bResult AndAlso My.Computer.FileSystem.FileExists(pCFGFile) = False Then
            bResult = False
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "CFG-Datei existiert nicht, Funktion abgebrochen.", True, False, True)
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("" & vbNewLine & "CFG-file does not exist, function cancelled.", True, False, True)
            End If
        End If

        ' From here on the path is known to be non-empty, to have an accepted extension and to
        ' exist.
        If Not bResult Then Return False
        'main functionality
        Dim Ta As Transaction = Nothing
        Dim acadLock As DocumentLock = Nothing
        Try
            ' The lock is taken before the transaction starts, and in Finally it is released after
            ' the transaction is disposed.
            acadLock = AcadDoc.LockDocument

            ' One transaction covers all lines, so an exception on any line discards every change,
            ' including those of earlier lines, because Commit is never reached.
            Ta = AcadDoc.Database.TransactionManager.StartTransaction

            ' Read with the system default encoding, so non-ASCII layer names come through
            ' correctly only if the file uses that encoding.
            Dim sLines() As String = System.IO.File.ReadAllLines(pCFGFile, Text.Encoding.Default)
            If sLines.Length > 0 Then
                Dim iLineCount As Integer = 0
                For Each sLine As String In sLines
                    ' Counted before any check, so the number shown in 'Line invalid/ignored' is
                    ' 1-based.
                    iLineCount += 1
                    ' Turning '|' and ',' into ';' lets all three separators work; 'WALL,A_WALL'
                    ' becomes 'WALL;A_WALL'. A line is used only when TORTERIO_CharCount then
                    ' finds exactly one ';', so 'A;B,C' (two) or an empty line (none) is reported
                    ' as invalid.
                    sLine = sLine.Replace("|", ";").Replace(",", ";")
                    If TORTERIOTools.TORTERIOString.TORTERIO_CharCount(sLine, ";") = 1 Then
                        Dim sOld As String = sLine.Split(";"c)(0).Trim
                        Dim sNew As String = sLine.Split(";"c)(1).Trim
                        ' Both parts are trimmed first, so ' ;A_WALL' fails here and goes to the
                        ' invalid-line message.
                        If sOld <> String.Empty AndAlso sNew <> String.Empty Then
                            ' The line goes on only when this call returns a valid, not-erased id
                            ' for the old name; otherwise it is skipped without any message.
                            Dim idLayold As ObjectId = CBoxToolsCAD.createLayer(Ta, AcadDoc.Database, sOld, 7, -1, 0.0, "", True, False, 0)
                            If idLayold.IsValid AndAlso idLayold.IsErased = False Then
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Umbenennen: " & sOld & " ==> " & sNew, True, False, True)
                                Else
                                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Renaming: " & sOld & " ==> " & sNew, True, False, True)
                                End If

                                'rename layer
                                Dim bStepDone As Boolean = True
                                ' The target id decides the path. A valid layer with a different
                                ' id means entities are moved onto it; otherwise the old record
                                ' itself is renamed.
                                Dim ObjID As ObjectId = CBoxToolsCAD.createLayer(Ta, AcadDoc.Database, sNew, 7, -1, 0.0, "", True, False, 0)
                                If ObjID.IsValid AndAlso ObjID.IsErased = False AndAlso ObjID <> idLayold Then
                                    bStepDone = True
                                Else
                                    Dim LTR As LayerTableRecord
                                    LTR = Ta.GetObject(idLayold, OpenMode.ForWrite)
                                    Try
                                        ' A successful rename keeps the record and its id, so
                                        ' entities already follow it, and bStepDone False skips
                                        ' both moving and erasing.
                                        LTR.Name = sNew
                                        bStepDone = False
                                    Catch exc As Exception
                                        ' If the rename throws, a clone carrying the new name is
                                        ' added to the layer table and registered with the
                                        ' transaction. bStepDone True then moves entities onto the
                                        ' clone and erases the original.
                                        Dim LTRNew As LayerTableRecord = LTR.Clone
                                        LTRNew.Name = sNew
                                        ObjID = CType(Ta.GetObject(AcadDoc.Database.LayerTableId, OpenMode.ForWrite), LayerTable).Add(LTRNew)
                                        Ta.AddNewlyCreatedDBObject(LTRNew, True)
                                        bStepDone = True
                                    End Try
                                End If

                                If bStepDone Then
                                    If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                                        'change layer-ids
                                        Dim BTR As BlockTable = Ta.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
                                        Dim EntID As ObjectId
                                        For Each EntID In BTR
                                            If EntID.IsValid AndAlso EntID.IsErased = False Then
                                                Dim BTR2 As BlockTableRecord
                                                BTR2 = Ta.GetObject(EntID, OpenMode.ForRead)
                                                If BTR2.IsAProxy Then
                                                    'ignore
                                                ElseIf BTR2.IsFromExternalReference Then
                                                    'ignore
                                                ElseIf BTR2.IsFromOverlayReference Then
                                                    'ignore
                                                Else
                                                    SetLayID(Ta, BTR2, sOld, ObjID)
                                                End If
                                            End If
                                        Next

                                        'purge old layer
                                        Try
                                            ' Entities were moved first, so those in the scanned
                                            ' records no longer use the old layer when it is
                                            ' erased. The current layer is left in place and only
                                            ' reported.
                                            If idLayold <> AcadDoc.Database.Clayer Then
                                                Ta.GetObject(idLayold, OpenMode.ForWrite).Erase()
                                            Else
                                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                    TORTERIOMessaging.MessageAdd2("Layer-Alt ist der aktuelle Layer, kann nicht bereinigt/gelöscht werden.", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                                                Else
                                                    TORTERIOMessaging.MessageAdd2("Layer-Old is the current layer, can't be purged/erased.", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ' A failed erase is reported as Info only and does not
                                            ' stop the following lines.
                                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                TORTERIOMessaging.MessageAdd2("Layer-Alt kann nicht bereinigt/gelöscht werden.", ex, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                                            Else
                                                TORTERIOMessaging.MessageAdd2("Layer-Old can't be purged/erased.", ex, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                                            End If
                                        End Try
                                    End If
                                End If
                            End If
                        Else
                            ' Reached when one side of the single separator is empty after
                            ' trimming.
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Zeile ungültig/ignoriert: " & iLineCount.ToString, True, False, True)
                            Else
                                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Line invalid/ignored: " & iLineCount.ToString, True, False, True)
                            End If
                        End If
                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Zeile ungültig/ignoriert: " & iLineCount.ToString, True, False, True)
                        Else
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Line invalid/ignored: " & iLineCount.ToString, True, False, True)
                        End If
                    End If
                Next
            End If

            ' Committed once, after the last line; Regen then redraws so moved entities show the
            ' properties of their new layer.
            Ta.Commit()

            bResult = True

            AcadDoc.Editor.Regen()
        Catch exc As Exception
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Umbenennen von Layern basierend auf CFG-file.", exc, TORTERIOMessaging.MsgTypes.Critical, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error renaming layer(s) by CFG-file.", exc, TORTERIOMessaging.MsgTypes.Critical, False, Nothing)
            End If
            ' Any exception from reading the file, the transaction or a layer operation ends the
            ' whole run with this Critical message.
            bResult = False
        Finally
            ' Disposing an uncommitted transaction discards its changes; this runs before the lock
            ' is released.
            If Ta IsNot Nothing Then Ta.Dispose()
            If acadLock IsNot Nothing Then acadLock.Dispose()
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Walks one block table record and passes each entity, and each attribute reference of a block
    ''' reference, to the entity overload.
    ''' </summary>
    Private Sub SetLayID(ByVal ta As Transaction, ByVal bltabrec As BlockTableRecord, ByVal OldLayName As String, ByVal newLayID As ObjectId)

        'alle Entities eines BlockTableRecords (also vom TableRecord des Layouts) Layer im Child auswechseln
        Using ModelSpace As BlockTableRecordEnumerator = bltabrec.GetEnumerator
            Dim objID As ObjectId
            Do While ModelSpace.MoveNext
                objID = ModelSpace.Current
                If objID.IsValid AndAlso objID.IsErased = False Then
                    Dim ent As Entity
                    ' Read only: SetLayID upgrades just the entities it moves.
                    ent = ta.GetObject(objID, OpenMode.ForRead)

                    'Layername setzen
                    Call SetLayID(ta, ent, OldLayName, newLayID)

                    'sind evt. angehängte Objekte definiert (Attribute) auch noch durchgehen
                    If TypeOf ent Is BlockReference Then
                        Dim bref As BlockReference = CType(ent, BlockReference)
                        Dim blkdef As BlockTableRecord = ta.GetObject(bref.BlockTableRecord, OpenMode.ForRead)
                        'Attribute durchgehen (Attributsdefinitionen holen)
                        If bref.AttributeCollection IsNot Nothing AndAlso bref.AttributeCollection.Count > 0 Then
                            ' Attribute references are owned by the block reference, not by a
                            ' block table record, so the block-table scan in executeFunction would
                            ' not reach them without this loop.
                            For Each attID As ObjectId In bref.AttributeCollection
                                If attID.IsValid AndAlso attID.IsErased = False Then
                                    Dim attref As Entity = CType(ta.GetObject(attID, OpenMode.ForRead), Entity)

                                    'Layername setzen
                                    Call SetLayID(ta, attref, OldLayName, newLayID)
                                End If
                            Next
                        End If
                    End If
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Names are compared in lower case, so an entity on 'wall' is moved when OldLayName is 'WALL'.
    ''' Matching by name works on both paths because the old record keeps its name whenever this
    ''' method is called.
    ''' </summary>
    Private Sub SetLayID(ByVal ta As Transaction, ByVal Ent As Entity, ByVal OldLayName As String, ByVal newLayID As ObjectId)
        'altes Layer ist neues Layer, dann wieder auf das Layer umschreiben
        If Ent.Layer.ToLower = OldLayName.ToLower Then
            'Get Enity for writing and set layer
            If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
            ' Assigning the id rather than a name targets the exact record chosen in
            ' executeFunction, including a clone added in the same transaction.
            Ent.LayerId = newLayID
        Else
            'do nothing, it's another layer
        End If
    End Sub
#End Region

#End Region
#End Region

    ''' <summary>
    ''' Shown in the property grid under Function-Details and edited with a file-open editor; the
    ''' value is only checked when executeFunction runs.
    ''' </summary>
    <Browsable(True), DisplayName("CFG Datei"),
    Description("Datei in der die umbenannten Layer stehen"),
    Category("Function-Details"),
    Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_CFG_OPEN), GetType(UITypeEditor))>
    Public Property CFGFile As String
        Get
            Return pCFGFile
        End Get
        Set(value As String)
            pCFGFile = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty string, so an unset property is caught by the Trim test in
    ''' executeFunction and reported as not defined.
    ''' </summary>
    Dim pCFGFile As String = ""
End Class
