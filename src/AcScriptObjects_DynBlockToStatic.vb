' Converts dynamic block references chosen by block-name and layer-name filters into references of
' named static block definitions, one name per distinct set of dynamic property values.
' executeFunction locks the document and opens a single transaction. For each dynamic reference,
' it freezes parameter fields in the attributes of every reference sharing the same definition and
' builds a name from a base name plus the property values. It then converts the reference with
' ConvertToStaticBlock, erases hidden entities from the new definition and repoints every
' reference of the old definition to it. All changes are committed together, and an uncaught error
' discards them.
Imports System.ComponentModel
Imports System.Drawing

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIOAcCon = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIOAcT = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports ISHM = TORTERIO.TORTERIOTools.TORTERIOMessaging

<Serializable()> Public Class AcScriptObjects_DynBlockToStatic
    Inherits CBoxBase

#Region "Definitions and declarations"
    'Common Definitions

    Private pModelSpaceOnly As Boolean = False
    ''' <summary>
    ''' Both filters default to '*', so the function covers every block and layer unless narrowed;
    ''' an empty value stops executeFunction before any work is done.
    ''' </summary>
    Private pLayerNameFilter As String = "*"
    Private pBlockNameFilter As String = "*"

    '-- Own graphic for function in tree for "SmallImage" view of tree elements
    Private pUserDef_FunctionTreeIconImageSmall As Image = Nothing

    '-- Own graphic for function in tree for "LargeImage" view of tree elements
    Private pUserDef_FunctionTreeIconImageLarge As Image = Nothing

    Private Const pTolerance As Double = 0.00001

    '-- Function Define AcScriptItemName
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' A language code starting with DE, in any letter case, gives German; every other code
            ' gives English, here and in every message below.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Dynamische Blöcke in statische Blöcke umbauen"
            Else
                Return "Convert dynamic blocks to static blocks."
            End If
        End Get
    End Property

    '-- Function Define AcScriptItemDescription
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf & "Dynamische Blöcke in statische Blöcke umbauen"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Convert dynamic blocks to static blocks."
            End If
        End Get
    End Property

    'Classification
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name from CBoxConstants, chosen by the numeric language code, files this
            ' function under the block group.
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
                Return "Dynamische Blöcke in statische Blöcke umbauen"
            Else
                Return "Convert dynamic blocks to static blocks."
            End If
        End Get
    End Property
#End Region

#Region "Routines for init, execute and othe common functions"
    '-- Function Define DescriptionsLong
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim s As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            s = "Diese Funktion konvertiert alle dynamischen Blöcke, die mit dem Namen '*Uxxxxx' angezeigt werden, zu statischen Blöcken"
            s &= vbCrLf & "Die Namensvergabe entspricht dem Namen der Basisblockdefinition + laufende Nummer."
        Else
            s = "This function converts dynamic blocks display with name '*Uxxxx' to static blocks"
            s &= vbCrLf & "The naming convention is first the name of the base-block and then a counter."
        End If
        Return s
    End Function

#Region "Limit Modules to named customers"
    'Try to be very tolerant with the names of the companies
    'This given list will be used with a "Contains" statement to TORTERIO_*
    'Possible that other companies should be able to run that script as well
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            ' Two name patterns separated by ';'.
            Return "TORTERIO_*;Torlatia"
        End Get
    End Property
#End Region

    '-- Init Assembly "common" AutoCAD-Components
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' No preparation is needed, so initialisation always reports success.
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
        ' The checks are chained on bReturn, so only the first missing filter is reported.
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
        Dim bShowMessagesAsRunning As Boolean = True
        If bReturn Then
            Dim acTrans As Transaction = Nothing
            Dim acDocLock As DocumentLock = Nothing
            ' Counts references switched to a static definition, not the number of definitions
            ' created.
            Dim iCounter As Integer = 0
            Try
                ' The lock is taken before the transaction and released after it in Finally.
                acDocLock = AcadDoc.LockDocument
                '-- Create Transaction
                acTrans = AcadDoc.Database.TransactionManager.StartTransaction()

                '-- Get Block-References
                Dim acObjIdColl As ObjectIdCollection = Nothing
                ' This helper returns ObjectIds instead of a selection set and receives the open
                ' transaction; pModelSpaceOnly is forwarded to it.
                acObjIdColl = TORTERIOAcT.getSelectionSet_ByDynamicBlockNames(AcadDoc.Editor, acTrans, pBlockNameFilter, pLayerNameFilter, pModelSpaceOnly, False, "")
                If acObjIdColl IsNot Nothing AndAlso acObjIdColl.Count > 0 Then
                    For Each acObjId As ObjectId In acObjIdColl
                        '-- Open Block-Reference
                        Dim acBlkRef As BlockReference = acTrans.GetObject(acObjId, OpenMode.ForRead)
                        '-- Check if that blockref is dynamic
                        If acBlkRef.IsDynamicBlock Then
                            ' The definition this reference currently uses; the references
                            ' gathered from it next are the ones repointed at the end of this
                            ' block.
                            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(acBlkRef.BlockTableRecord, OpenMode.ForRead)
                            ' Direct references only, with validity forced. The list is taken
                            ' before the conversion, so it still names the references of the old
                            ' definition when they are repointed below.
                            Dim vBlkRefIds As ObjectIdCollection = acBlkTblRec.GetBlockReferenceIds(True, True)
                            If vBlkRefIds IsNot Nothing AndAlso vBlkRefIds.Count > 0 Then
                                For Each acObjId1 As ObjectId In vBlkRefIds
                                    ' Opened with force-open-on-locked-layer, so references on
                                    ' locked layers get their attribute fields frozen too.
                                    Dim acBlkRef1 As BlockReference = CType(acTrans.GetObject(acObjId1, OpenMode.ForWrite, False, True), BlockReference)
                                    If acBlkRef1.AttributeCollection IsNot Nothing AndAlso acBlkRef1.AttributeCollection.Count > 0 Then
                                        For Each acObjId2 As ObjectId In acBlkRef1.AttributeCollection
                                            If acObjId2.IsValid AndAlso Not acObjId2.IsErased Then
                                                Dim acAttr As AttributeReference = CType(acTrans.GetObject(acObjId2, OpenMode.ForRead), AttributeReference)
                                                Dim sAttText As String = acAttr.getTextWithFieldCodes
                                                ' Upper-casing makes the test case-insensitive.
                                                ' Field codes containing ').PARAMETER(' read a
                                                ' dynamic block parameter, and ConvertFieldToText
                                                ' replaces them with their current text, so the
                                                ' displayed value is kept after the definition
                                                ' changes.
                                                If sAttText.ToUpper.Contains(").PARAMETER(") Then
                                                    acAttr.UpgradeOpen()
                                                    acAttr.ConvertFieldToText()
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                            ' Start of the new definition name, taken from getBlockName for this
                            ' reference.
                            Dim sBlockNameFullNew As String = TORTERIOAcT.getBlockName(acTrans, acBlkRef, True)
                            If acBlkRef.DynamicBlockReferencePropertyCollection IsNot Nothing AndAlso acBlkRef.DynamicBlockReferencePropertyCollection.Count > 0 Then
                                ' Appends every dynamic property except Origin as
                                ' '__$$name_$_value'. For example, a start of 'Door' with Width
                                ' 900 and Visibility Open gives
                                ' 'Door__$$Width_$_900__$$Visibility_$_Open'. The same property
                                ' values always produce the same name, which the catch below
                                ' relies on.
                                For Each acDynBlkPrpty As DynamicBlockReferenceProperty In acBlkRef.DynamicBlockReferencePropertyCollection
                                    If acDynBlkPrpty.PropertyName.ToUpper <> "ORIGIN" Then
                                        sBlockNameFullNew &= "__$$" & acDynBlkPrpty.PropertyName & "_$_" & acDynBlkPrpty.Value.ToString
                                    End If
                                Next
                            Else
                                ' A dynamic reference that exposes no properties gets the fixed
                                ' suffix '_DYN' instead.
                                sBlockNameFullNew &= "_DYN"
                            End If
                            ' Characters are stripped or replaced in a fixed order; for example,
                            ' 'a/b' becomes 'ab' and '<1>' becomes '_lt_1_gt_'.
                            If sBlockNameFullNew.Contains("(") Then sBlockNameFullNew = sBlockNameFullNew.Replace("(", "")
                            If sBlockNameFullNew.Contains(")") Then sBlockNameFullNew = sBlockNameFullNew.Replace(")", "")
                            If sBlockNameFullNew.Contains("/") Then sBlockNameFullNew = sBlockNameFullNew.Replace("/", "")
                            If sBlockNameFullNew.Contains("\") Then sBlockNameFullNew = sBlockNameFullNew.Replace("\", "")
                            ' Chr(44) is a comma and Chr(58) a colon, and both become dots.
                            ' Because Value.ToString follows the current culture, a value shown as
                            ' 12,5 ends up as 12.5 in the name.
                            If sBlockNameFullNew.Contains(Chr(44)) Then sBlockNameFullNew = sBlockNameFullNew.Replace(Chr(44), ".")
                            If sBlockNameFullNew.Contains(Chr(58)) Then sBlockNameFullNew = sBlockNameFullNew.Replace(Chr(58), ".")
                            If sBlockNameFullNew.Contains("<") Then sBlockNameFullNew = sBlockNameFullNew.Replace("<", "_lt_")
                            If sBlockNameFullNew.Contains(">") Then sBlockNameFullNew = sBlockNameFullNew.Replace(">", "_gt_")
                            If sBlockNameFullNew.Contains("""") Then sBlockNameFullNew = sBlockNameFullNew.Replace("""", "")

                            '-- Create new static bloc definition
                            Dim acBlkTblRecNewStaticBlk As BlockTableRecord = Nothing
                            Try
                                ' A failure here does not abort the run when a definition of
                                ' that name exists. The catch looks the name up instead, e.g.
                                ' when an earlier pass already created one with these values.
                                acBlkRef.ConvertToStaticBlock(sBlockNameFullNew)
                                ' Read back from the reference after ConvertToStaticBlock, so this
                                ' is the definition the reference now uses.
                                acBlkTblRecNewStaticBlk = CType(acTrans.GetObject(acBlkRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

                                '-- Eliminate invisible objects
                                For Each acObjId0 As ObjectId In acBlkTblRecNewStaticBlk
                                    Dim acEnt0 As Entity = CType(acTrans.GetObject(acObjId0, OpenMode.ForRead), Entity)
                                    ' Entities whose Visible flag is off in the new definition are
                                    ' erased, so only what the reference displayed remains.
                                    If Not acEnt0.Visible Then
                                        ' Reopened for write, which also succeeds on a locked
                                        ' layer, rather than upgraded from the read-only open.
                                        acEnt0 = CType(acTrans.GetObject(acObjId0, OpenMode.ForWrite, False, True), Entity)
                                        acEnt0.Erase()
                                    End If
                                Next
                            Catch ex As System.Exception
                                '-- If the static block cannot be created, then get the existing one with that name.
                                acBlkTblRecNewStaticBlk = TORTERIOAcT.getBlockDef(acTrans, AcadDoc.Database, sBlockNameFullNew, OpenMode.ForRead)
                                '-- No block of that name: the conversion's own error goes to the outer handler.
                                If acBlkTblRecNewStaticBlk Is Nothing Then Throw
                            End Try

                            '-- Change BlockDefinition of each reference
                            If vBlkRefIds IsNot Nothing AndAlso vBlkRefIds.Count > 0 Then
                                ' Every reference of the old anonymous definition, acBlkRef
                                ' included, is switched to the static one. If no definition
                                ' was obtained above, the conversion's error has reached the
                                ' outer handler and nothing is committed.
                                For Each acObjId3 As ObjectId In vBlkRefIds
                                    ' Opened for write with default options. If this open throws,
                                    ' the exception reaches the outer handler and the whole run is
                                    ' discarded.
                                    Dim acBlkRef3 As BlockReference = acTrans.GetObject(acObjId3, OpenMode.ForWrite)
                                    ' Only the definition reference changes; the position, scale,
                                    ' rotation and attribute references of the block reference
                                    ' stay as they were.
                                    acBlkRef3.BlockTableRecord = acBlkTblRecNewStaticBlk.ObjectId
                                    ' iCounter counts the converted references.
                                    iCounter += 1
                                Next
                            End If

                        End If
                    Next
                End If

                '-- Commit
                acTrans.Commit()
                ' Reached only after a successful commit; the reported count covers every
                ' repointed reference.
                bReturn = True
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOAcCon.AcSendMessage("Blöcke konvertiert: " & iCounter.ToString, True, False, True)
                Else
                    TORTERIOAcCon.AcSendMessage("Blocks converted: " & iCounter.ToString, True, False, True)
                End If
            Catch ex As System.Exception
                ' Any error reaching this handler leaves the transaction uncommitted, so disposing
                ' it in Finally undoes every conversion and field change of the run.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ISHM.MessageAdd2("Fehler beim Konvertieren von dynamischen Blöcken in statische Blöcke.", ex, ISHM.MsgTypes.Common, False, Nothing)
                Else
                    ISHM.MessageAdd2("Error converting dynamic blocks to static blocks", ex, ISHM.MsgTypes.Common, False, Nothing)
                End If
                bReturn = False
            Finally
                ' The transaction is disposed before the lock is released.
                If acTrans IsNot Nothing Then acTrans.Dispose()
                If acDocLock IsNot Nothing Then acDocLock.Dispose()
            End Try
        End If
        Return bReturn
    End Function

#End Region

#Region "Action Parameters Definitions"
    ''' <summary>
    ''' Plain field access; an empty value is rejected only in executeFunction.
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
    ''' Stores the text as given; validation happens when executeFunction runs.
    ''' </summary>
    <Browsable(True), _
    DisplayName("Blockname-Fiter"), _
    Description("Blockname-Filter (base dynamic block-name), multiple names separated by ';', wildchar allowed." & vbCrLf & _
                "Blockname-Filter (des Basisblocks), Mehrfachangaben durch ';' getrennt, Wildchar zulässig"), _
    Category("Function-Details")> _
    Public Property BlockName() As String
        Get
            Return pBlockNameFilter
        End Get
        Set(value As String)
            pBlockNameFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Read only when executeFunction calls the selection helper; its default is False.
    ''' </summary>
    <Browsable(True), _
    DisplayName("ModelSpace-Only"), _
    Description("Check only objects in Modelspace (Paperspace not supported yet)."), _
    Category("Function-Details")> _
    Public Property ModelSpaceOnly() As Boolean
        Get
            Return pModelSpaceOnly
        End Get
        Set(value As Boolean)
            pModelSpaceOnly = value
        End Set
    End Property
#End Region

End Class
