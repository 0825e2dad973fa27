' Erases block references that sit on the same insertion point as another selected reference,
' keeping one reference from each such group. executeFunction first checks that both name filters
' are set. It then locks the document, opens one transaction and gets the references that match
' the block-name and layer-name filters from TORTERIOAcT. It compares their positions in a
' work-list loop. Erasures become permanent only when the transaction is committed, after which
' the number of erased references is reported. The filters are set through the LayerName and
' BlockName properties, which the property grid shows under Function-Details.
Imports System.ComponentModel
Imports System.Drawing

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIOAcCon = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIOAcT = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports ISHM = TORTERIO.TORTERIOTools.TORTERIOMessaging

<Serializable()>
Public Class AcScriptObjects_DelDoubleBlks
    Inherits CBoxBase

#Region "Definitions and declarations"
    'Common Definitions
    Private pLayerNameFilter As String = ""
    ''' <summary>
    ''' Both filters start empty, and executeFunction refuses to run while either is empty, so each
    ''' must be set before the function does anything.
    ''' </summary>
    Private pBlockNameFilter As String = ""

    '-- Own graphic for function in tree for "SmallImage" view of tree elements
    Private pUserDef_FunctionTreeIconImageSmall As Image = Nothing

    '-- Own graphic for function in tree for "LargeImage" view of tree elements
    Private pUserDef_FunctionTreeIconImageLarge As Image = Nothing

    ''' <summary>
    ''' Largest distance, in drawing units, at which two insertion points count as the same. For
    ''' example, (0,0,0) and (0.000005,0,0) are 0.000005 apart and match, while (0,0,0) and
    ''' (0.0001,0,0) do not.
    ''' </summary>
    Private Const pTolerance As Double = 0.00001

    '-- Function Define AcScriptItemName
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any language code starting with DE, in any letter case, selects the German text, and
            ' every other code gets English. The same test chooses the language of every text and
            ' message in this class.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Löschen doppelter Blockeinfügungen (Blöcke am gleichen Einfügepunkt)"
            Else
                Return "Delete double block-insertions (blocks on same position)"
            End If
        End Get
    End Property

    '-- Function Define AcScriptItemDescription
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Löschen doppelter Blockeinfügungen (Blöcke am gleichen Einfügepunkt)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Delete double block-insertions (blocks on same position)"
            End If
        End Get
    End Property

    'Classification
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The shared group name from CBoxConstants, chosen by the numeric language code, puts
            ' this function into the block group.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_BLOCK(LanguageCodeAsInt)
        End Get
    End Property

    '-- Function Define Enabled Status
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    '-- Function Define Name for CBox
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Löschen doppelter Blockeinfügungen (Blöcke am gleichen Einfügepunkt)"
            Else
                Return "Delete double block-insertions (blocks on same position)"
            End If
        End Get
    End Property
#End Region

#Region "Routines for init, execute and othe common functions"
    '-- Function Define DescriptionsLong
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim s As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            s = "Diese Funktion löscht an gleichen Positionen liegende Blockeinfügungen (Modellbereich)"
            s &= vbCrLf & "Es werden dabei nur Blockeinfügepunkte verglichen, um zu erkennen, ob Blockeinfügungen als ident angesehen werden oder nicht."
            s &= vbCrLf & "Andere Eigenschaften (Blockname, Skalierung, Drehung, Attributsinhalte, ... ) werden nicht verglichen."
            s &= vbCrLf
            s &= vbCrLf & "Diese Filter können einfache Namen sein, bei Mehrfachangaben sollten diese durch ';' getrennt sein (bitte keine Leerschritte nach dem ';'), auch WildChar (Fragezeichen und Stern) können verwendet werden."
        Else
            s = "This function deletes blockinsertions if they are inserted on the same position (model-space)."
            s &= vbCrLf & "Only block insertion points will be compared to see if a block-insertion 'is equal' to another one or not."
            s &= vbCrLf & "Other properties like blockname, scaling, rotation, attribute-values will not be compared."
            s &= vbCrLf
            s &= vbCrLf & "This filter can have single names as well as multiple names separated by ';' and can also contain wild-char ';' and '?'."
        End If
        Return s
    End Function

#Region "Limit Modules to named customers"
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
#End Region

    '-- Init Assembly "common" AutoCAD-Components
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' Nothing has to be prepared for this function, so initialisation reports success every
        ' time.
        Dim bReturn As Boolean = False
        Try
            bReturn = True
        Catch ex As System.Exception
        End Try
        Return bReturn
    End Function
#End Region

#Region "Main Section"
    '-- Execute function
    Public Overrides Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim bReturn As Boolean = True
        ' Each check runs only while bReturn is still True, so at most one message is posted; a
        ' missing block filter hides a missing layer filter.
        If bReturn AndAlso String.IsNullOrEmpty(pBlockNameFilter) Then
            bReturn = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ISHM.MessageAdd2("Kein (gültiger) 'Blockname-Filter' definiert", Nothing, ISHM.MsgTypes.Common, False, Nothing)
            Else
                ISHM.MessageAdd2("No (valid) filter for 'Blockname-Filter' defined", Nothing, ISHM.MsgTypes.Common, False, Nothing)
            End If
        End If
        If bReturn AndAlso String.IsNullOrEmpty(pLayerNameFilter) Then
            bReturn = False
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ISHM.MessageAdd2("Kein (gültiger) 'Layername-Filter' definiert", Nothing, ISHM.MsgTypes.Common, False, Nothing)
            Else
                ISHM.MessageAdd2("No (valid) filter for 'Layername-Filter' defined", Nothing, ISHM.MsgTypes.Common, False, Nothing)
            End If
        End If
        If bReturn Then
            Dim acTrans As Transaction = Nothing
            Dim acDocLock As DocumentLock = Nothing
            ' Number of references erased in this run; it is reported only after a successful
            ' commit.
            Dim iCounter As Integer = 0
            Try
                ' The lock is taken before the transaction starts and released after the
                ' transaction is disposed in Finally, so every change is made and ended while the
                ' document is locked.
                acDocLock = AcadDoc.LockDocument
                '-- Create Transaction
                acTrans = AcadDoc.Database.TransactionManager.StartTransaction()

                '-- Get Block-References
                Dim acSelSet As SelectionSet = TORTERIOAcT.getSelectionSet_ByBlockNames(AcadDoc.Editor, pBlockNameFilter, pLayerNameFilter, True, False, "")
                ' A null or empty selection skips the comparison, but the empty transaction is
                ' still committed and zero erased references are reported.
                If acSelSet IsNot Nothing AndAlso acSelSet.GetObjectIds.Length > 0 Then
                    ' References are opened read-only; only the ones chosen for erasing are
                    ' upgraded to write further down.
                    Dim acBlkRefColl As DBObjectCollection = TORTERIOAcT.SelectionSet_to_DBObjectCollection(acSelSet, acTrans, OpenMode.ForRead)
                    ' Work-list loop: item 0 is the reference of the current pass and is removed
                    ' at the end of that pass, so there is one pass per selected reference. Each
                    ' pass erases at most one other reference. An erased reference still acts as
                    ' the reference of its own later pass, so a whole chain is cleared: with A, B
                    ' and C on one point, A's pass erases B, B's pass erases C, and only A is
                    ' kept.
                    While acBlkRefColl.Count > 0
                        Dim acBlkRef As BlockReference = CType(acBlkRefColl.Item(0), BlockReference)
                        Dim acPoint As Point3d = acBlkRef.Position()
                        For Each acBlkRef1 As BlockReference In acBlkRefColl
                            ' Skips references erased in an earlier pass and the current reference
                            ' itself, which is recognised by its handle.
                            If Not acBlkRef1.IsErased AndAlso acBlkRef.Handle <> acBlkRef1.Handle Then
                                If acBlkRef1.Position.DistanceTo(acPoint) <= pTolerance Then
                                    ' Only the matched reference is upgraded to write; every other
                                    ' reference stays read-only.
                                    If Not acBlkRef1.IsWriteEnabled Then acBlkRef1.UpgradeOpen()
                                    acBlkRef1.Erase()
                                    iCounter += 1
                                    ' Leaves the pass after the first match; any further
                                    ' duplicates on that point are erased in later passes, as
                                    ' traced at the loop.
                                    Exit For
                                End If
                            End If
                        Next
                        ' Drops the current reference from the work list only; the object stays
                        ' open in the transaction.
                        acBlkRefColl.RemoveAt(0)
                    End While
                End If

                '-- Commit
                acTrans.Commit()
                ' Reached only if nothing threw, so the count that follows describes changes
                ' already committed to the database.
                bReturn = True
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcCon.AcSendMessage("Blöcke gelöscht: " & iCounter.ToString, True, False, True)
                Else
                    TORTERIOAcCon.AcSendMessage("Blocks erased: " & iCounter.ToString, True, False, True)
                End If

            Catch ex As System.Exception
                ' Any failure, including one inside the selection helper, leaves the transaction
                ' uncommitted; disposing it in Finally then rolls back every erase of this run.
                ISHM.MessageAdd2("Error delete double Block-Insertions", ex, ISHM.MsgTypes.Common, False, Nothing)
                bReturn = False
            Finally
                ' The transaction is disposed before the document lock is released, the reverse of
                ' the order in which they were acquired.
                If acTrans IsNot Nothing Then acTrans.Dispose()
                If acDocLock IsNot Nothing Then acDocLock.Dispose()
            End Try
        End If
        Return bReturn
    End Function
#End Region

#Region "Action Parameters Definitions"
    ''' <summary>
    ''' Plain field access with no validation; an empty value is rejected only when executeFunction
    ''' runs.
    ''' </summary>
    <Browsable(True), _
    DisplayName("Layername-Filter"), _
    Description("Layername-Filter, multiple names separated by ';', wildchar allowed." & vbCrLf & _
                "Layernamen-Filter, Mehrfachangaben durch ';' getrennt, Wildchar zulässig"), _
    Category("Function-Details")> _
    Public Property LayerName() As String
        Get
            Return pLayerNameFilter
        End Get
        Set(value As String)
            pLayerNameFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Like LayerName, this only stores the text; executeFunction rejects an empty value before any
    ''' selection is made.
    ''' </summary>
    <Browsable(True), _
    DisplayName("Blockname-Fiter"), _
    Description("Blockname-Filter, multiple names separated by ';', wildchar allowed." & vbCrLf & _
                "Blockname-Filter, Mehrfachangaben durch ';' getrennt, Wildchar zulässig"), _
    Category("Function-Details")> _
    Public Property BlockName() As String
        Get
            Return pBlockNameFilter
        End Get
        Set(value As String)
            pBlockNameFilter = value
        End Set
    End Property

#End Region

End Class
