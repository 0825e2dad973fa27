' Creates one paper-space layout for each border block found in model space, and optionally in
' resolved external references. Each layout's paper, viewport and name come from the border's
' extents and from attribute values of a title block placed inside the border. executeFunction
' runs the whole pipeline under one document lock and one read transaction. getBlockRefs2 collects
' the blocks. The nested class holds each border's extents and resolved formulas. Title blocks are
' matched to borders by their centre point, and names are made unique in a sorted list.
' createLayout is then called per border in name order.
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' The private setting fields below are the state that travels with instances of this class; the
''' browsable properties only read and write them.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_LayoutsFromModel

    Inherits CBoxBase

    ''' <summary>
    ''' Name and layer filters are passed unchanged to the selection helpers, so their wildcard and
    ''' list syntax is whatever those helpers accept. An empty name and an empty layer for the
    ''' border block makes executeFunction stop early.
    ''' </summary>
    Private pBlockName_BorderBlock As String = ""    ' de: Blockname für Lookup des Rahmen-Blocks
    Private pBlockLayer_BorderBlock As String = ""    ' de: Layername für Lookup des Rahmen-Blocks
    Private pBlockName_TitleBlock As String = ""    ' de: Blockname für Lookup des Schriftkopf-Blocks
    Private pBlockLayer_TitleBlock As String = ""    ' de: Layername für Lookup des Schriftkopf-Blocks
    ''' <summary>
    ''' The three formulas hold tokens such as &lt;&lt;ATT:TAG&gt;&gt; that assignTitleBlock copies
    ''' into each border object and resolves against that border's title-block attributes.
    ''' </summary>
    Private pFormula_LayoutName As String = ""    ' de: Formel für Namensgebung des neuen Layouts
    Private pFormula_Scale As String = ""    ' de: Formel für Skalierung des Ausschnitts beim neuen Layout
    Private pFormula_PaperFormat As String = ""    ' de: Formel für Ermittlung des Papier-Formats für des neue Layout
    Private pViewportLayerName As String = "0"    ' de: Name das Layer auf dem die Ansichtsfenster erstellt werden
    Private pPlotterName As String = "DWG to PDF.pc3"    ' de: Name des Plotter/PC3 welcher dem Layout zugewiesen werden soll
    Private pPlotStyleName As String = "ACAD.CTB"    ' de: Name des Plotstils welcher dem Layout und Plot zugewiesen werden soll
    ''' <summary>
    ''' When True, createLayout deletes an existing layout of the same name before re-creating it.
    ''' When False, it leaves that layout alone and reports the border as not created.
    ''' </summary>
    Private pOverwriteExistingLayouts As Boolean = True    ' de: TRUE: bereits existierende Layouts überschreiben
    ''' <summary>
    ''' Read only by getBlockRefs2, which then also walks the model space of every resolved attached
    ''' or overlaid reference.
    ''' </summary>
    Private pScanXRefs As Boolean = False   ' de: TRUE: Scan XRef's for titleblocks and borders 

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "TORTERIO_DrawFunctions_LayoutsFromModel"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5901"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "Layouts from titleblocks in modelspace (DALVOVO)"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            ' The text starts with the group name, so it follows the same language selection as
            ' AcScriptItemGroupName.
            Return AcScriptItemGroupName & ": " & vbNewLine & "Function to create layouts based on borderblocks and titleblocks in modelspace. " & vbNewLine _
                & "For each borderblock a layout will be created, within the layout a viewport will be placed to see the full content of the modelspace." & vbNewLine _
                & "From the titleblock attribute-values will be used to set papersize, scale and layoutname."
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group label is taken from a table indexed by the base class's current language
            ' code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPEC(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            Return "Layouts from titleblocks in modelspace (DALVOVO)"
        End Get
    End Property

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "DALVOVO,TORTERIO_*"
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the item can be loaded, which is whatever AcScriptItemEnabled returns. Any
    ''' exception while reading it yields False.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim bRet As Boolean = False
        Try
            bRet = AcScriptItemEnabled
        Catch ex As Exception
        End Try
        Return bRet
    End Function

    ' de: Ausgeführte Funktion
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim bRet As Boolean = False
        ' Nothing is touched in the drawing unless the module is activated. The message language
        ' follows the short language code, German for codes starting with "DE".
        If IsActivated(Assembly.GetExecutingAssembly) = False Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
            End If
            bRet = False
        ElseIf (BlockName_BorderBlock.Trim.Length) + (BlockLayer_BorderBlock.Trim.Length) = 0 Then
            TORTERIOMessaging.MessageAdd2("Error occured during 'executeFunction', no Layer and no Blockname defined to find a Borderblock for a new Layout. Function cancelled!", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
        Else
            ' The lock and the transaction are released in Finally on every path. The transaction
            ' is used only for reading block references and is committed only when the work can go
            ' on.
            Dim AcadDocLock As DocumentLock = Nothing
            Dim AcadDocED As Editor = Nothing
            Dim TrAct As Transaction = Nothing
            Try
                AcadDocED = AcadDoc.Editor
                AcadDocLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                ' first of all find borderblocks and titleblocks available in modelspace before doing anything else
                Dim sltBordderBlocks As ObjectIdCollection = Nothing, sltTitleBlocks As ObjectIdCollection = Nothing
                Dim ContinueWork As Boolean = True

                ' find borderblock in modelspace
                If ContinueWork Then
                    ' getBlockRefs2 returns Nothing instead of an empty collection, so both checks
                    ' are kept.
                    sltBordderBlocks = getBlockRefs2(AcadDocED, TrAct, BlockName_BorderBlock, BlockLayer_BorderBlock)
                    If sltBordderBlocks Is Nothing OrElse sltBordderBlocks.Count < 1 Then
                        TORTERIOMessaging.MessageAdd2("Error occured during 'executeFunction', no Border-Blocks found. Function cancelled!", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                        ContinueWork = False
                    Else
                        ' continue
                    End If
                End If

                ' find titleblocks in modelspace
                If ContinueWork Then
                    sltTitleBlocks = getBlockRefs2(AcadDocED, TrAct, BlockName_TitleBlock, BlockLayer_TitleBlock)
                    If sltTitleBlocks Is Nothing OrElse sltTitleBlocks.Count < 1 Then
                        ' Missing title blocks are fatal only when some formula needs attribute
                        ' values. With all three formulas empty, layouts are built from defaults:
                        ' a numbered name, a paper size found from the border extents, and no
                        ' viewport scale.
                        If Formula_LayoutName.Trim.Length + Formula_PaperFormat.Trim.Length + Formula_Scale.Trim.Length > 0 Then
                            TORTERIOMessaging.MessageAdd2("Error occured during 'executeFunction', no Title-Blocks found. Function cancelled!", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                            ContinueWork = False
                        End If
                    End If
                End If

                ' initialize layout-data
                Dim AlLayouts As New Collection
                If ContinueWork Then
                    ' Each valid, not-erased border becomes a myBorderBlock that captures its
                    ' geometric extents at once; if none qualify the run stops.
                    For Each BlId As ObjectId In sltBordderBlocks
                        If BlId.IsValid AndAlso (BlId.IsErased = False) Then AlLayouts.Add(New myBorderBlock(TrAct, BlId))
                    Next
                    ContinueWork = If(AlLayouts.Count > 0, True, False)
                End If

                ' add titleblock information to layout-data
                If ContinueWork AndAlso sltTitleBlocks IsNot Nothing AndAlso sltTitleBlocks.Count > 0 Then
                    ' ContinueWork is reset here and becomes True again only if at least one title
                    ' block is assigned to some border. If every title block lies outside all
                    ' borders, or every assignment fails, nothing is created.
                    ContinueWork = False
                    For Each BlId As ObjectId In sltTitleBlocks
                        If BlId.IsValid AndAlso (BlId.IsErased = False) Then
                            Dim BlRef As BlockReference = TrAct.GetObject(BlId, OpenMode.ForRead)
                            Dim BlExt As Extents3d = BlRef.GeometricExtents
                            ' A title block is placed by the centre of its bounding box. For
                            ' extents (0,0)-(100,40) the test point is (50,20), which is then
                            ' checked against each border's rectangle.
                            Dim BlPnt As New Point2d((BlExt.MaxPoint.X + BlExt.MinPoint.X) / 2, (BlExt.MaxPoint.Y + BlExt.MinPoint.Y) / 2)
                            For Each ALentry As myBorderBlock In AlLayouts
                                If ALentry.isPointInBorder(BlPnt) Then
                                    ' Each title block goes to the first border, in selection
                                    ' order, that contains its centre and accepts it. A border hit
                                    ' by several title blocks keeps the formulas of the last one
                                    ' assigned.
                                    If ALentry.assignTitleBlock(TrAct, BlRef, Me) Then
                                        ContinueWork = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

                ' Committing ends the read transaction normally. It is disposed in Finally either
                ' way, and createLayout opens its own transactions later.
                If ContinueWork Then TrAct.Commit()

                ' create sorted list for layoutnames
                Dim layoutNumber As Int32 = 1
                Dim LayoutNames As SortedList(Of String, myBorderBlock) = Nothing
                If ContinueWork Then
                    ' The SortedList both detects duplicate names and fixes the order in which
                    ' layouts are created, which is alphabetical by key, not selection order.
                    LayoutNames = New SortedList(Of String, myBorderBlock)
                    For Each ALentry As myBorderBlock In AlLayouts
                        Dim LayName As String = ALentry.pFormula_LayoutName
                        If Not String.IsNullOrEmpty(LayName) Then
                            If Not LayoutNames.ContainsKey(LayName) Then
                                LayoutNames.Add(LayName, ALentry)
                            Else
                                ' A duplicate name gets a three-digit suffix, the first free one:
                                ' "Plan", "Plan (001)", "Plan (002)". If all 999 suffixes are
                                ' taken the border gets no entry and no layout.
                                For i As Int32 = 1 To 999
                                    Dim LNnew As String = LayName & " (" & Format(i, "000") & ")"
                                    If Not LayoutNames.ContainsKey(LNnew) Then
                                        ALentry.pFormula_LayoutName = LNnew
                                        LayoutNames.Add(LNnew, ALentry)
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            ' Borders without a resolved name are keyed "Unknown (001)", "Unknown
                            ' (002)" and so on to keep them distinct in the list. The name stored
                            ' on the border is left as it was.
                            For i As Int32 = 1 To 999
                                Dim LNnew As String = "Unknown (" & Format(i, "000") & ")"
                                If Not LayoutNames.ContainsKey(LNnew) Then
                                    ALentry.pFormula_LayoutName = LayName
                                    LayoutNames.Add(LNnew, ALentry)
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                End If

                ' create layouts
                Dim cntLayoutCreated As Int32 = 0, cntLayoutFailed As Int32 = 0, cntLayoutAlreadyExisting As Int32 = 0
                If ContinueWork Then
                    bRet = True
                    ' nextLayoutNumber counts successful layouts only. getLayoutName uses it to
                    ' build names such as "001" for borders whose name is empty.
                    Dim nextLayoutNumber As Integer = 1
                    For Each BorderBlock As myBorderBlock In LayoutNames.Values
                        ' The border's own extents are passed as the target size, so paper
                        ' matching and zooming use the model-space rectangle of that border.
                        ' Results are -1 for an error, 0 for a skipped layout and 1 for a created
                        ' one.
                        Select Case BorderBlock.createLayout(AcadDoc, PlotterName, pPlotStyleName, Viewport_LayerName, nextLayoutNumber, BorderBlock.pExtents, pOverwriteExistingLayouts, CType(255, TORTERIOMessaging.MsgTypes))
                            Case -1
                                cntLayoutFailed += 1
                                ' One failed or skipped layout makes the whole run return False,
                                ' but the loop still tries the remaining borders.
                                bRet = False
                            Case 0
                                cntLayoutAlreadyExisting += 1
                                bRet = False
                            Case 1
                                cntLayoutCreated += 1
                                nextLayoutNumber += 1
                        End Select
                    Next
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error occured during 'executeFunction' / Fehler während 'executeFunction'", ex, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                bRet = False
            Finally
                ' Disposing the transaction before the lock releases them in the reverse order to
                ' how they were taken.
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcadDocLock IsNot Nothing Then
                    AcadDocLock.Dispose()
                    AcadDocLock = Nothing
                End If
            End Try
        End If
        Return bRet
    End Function


    <Browsable(True)>
    <DisplayName("Borderblock BlockName")>
    <Description("Blockname as Filter to find a Borderblock." & vbNewLine _
                & "WildChar allowed, multiple names have to be separated by comma.")>
    <Category("Function-Details")>
    Public Property BlockName_BorderBlock() As String
        Get
            Return pBlockName_BorderBlock
        End Get
        Set(value As String)
            pBlockName_BorderBlock = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Borderblock LayerName")>
    <Description("Layername as Filter to find a Borderblock." & vbNewLine _
                & "WildChar allowed, multiple names have to be separated by comma.")>
    <Category("Function-Details")>
    Public Property BlockLayer_BorderBlock() As String
        Get
            Return pBlockLayer_BorderBlock
        End Get
        Set(value As String)
            pBlockLayer_BorderBlock = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("TitleBlock BlockName")>
    <Description("Blockname as Filter to find a Titleblock." & vbNewLine _
                & "If no TitleBlocks are defined, defaults will be used for Layout-creation.")>
    <Category("Function-Details")>
    Public Property BlockName_TitleBlock() As String
        Get
            Return pBlockName_TitleBlock
        End Get
        Set(value As String)
            pBlockName_TitleBlock = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Titleblock LayerName")>
    <Description("Layername as Filter to find a Titleblock." & vbNewLine _
                & "If no TitleBlocks are defined, defaults will be used for Layout-creation.")>
    <Category("Function-Details")>
    Public Property BlockLayer_TitleBlock() As String
        Get
            Return pBlockLayer_TitleBlock
        End Get
        Set(value As String)
            pBlockLayer_TitleBlock = value
        End Set
    End Property


    <Browsable(True)>
    <DisplayName("Formula LayoutName")>
    <Description("Formula for Name of Layout, e.g. <<ATT:TITLE>> means use Attribute 'TITLE' within the Titleblock as Name of the Layout to be created." & vbNewLine _
                  & "<<ATT:TITLE:3:2>> means the part of the attribute value starting with character at position 3 and 2 characters long.")>
    <Category("Function-Details")>
    Public Property Formula_LayoutName() As String
        Get
            Return pFormula_LayoutName
        End Get
        Set(value As String)
            pFormula_LayoutName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Formula Layout/Viewportscale")>
    <Description("Formula defining the scaling of the viewport in the new Layout." & vbNewLine _
                & "Sample: <<ATT:SCALE>> means use Attribute 'SCALE' within the Titleblock for the Viewport-Scale value." & vbNewLine _
                & "If that value is not defined, 1:1 will be assumed (1 unit in paperspace = 1 unit on plotter).")>
    <Category("Function-Details")>
    Public Property Formula_Scale() As String
        Get
            Return pFormula_Scale
        End Get
        Set(value As String)
            pFormula_Scale = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Formula Layout/Paperformat")>
    <Description("Formula to specify the Paperformat for the new Layout." & vbNewLine _
                  & "Sample: <<ATT:FORMAT>> means use Attribute 'FORMAT' within the Titleblock for the Paper-Format value." & vbNewLine _
                & "<<ATT:FORMAT:3:2>> means the part of the attribute value starting with character at position 3 and 2 characters long.")>
    <Category("Function-Details")>
    Public Property Formula_PaperFormat() As String
        Get
            Return pFormula_PaperFormat
        End Get
        Set(value As String)
            pFormula_PaperFormat = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Plotter Name")>
    <Description("Name of Plotter/PC3 to be used for layout creation.")>
    <Category("Function-Details")>
    Public Property PlotterName() As String
        Get
            Return pPlotterName
        End Get
        Set(value As String)
            pPlotterName = value
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Plotstyle Name")>
    <Description("Name of Plotstyle (has to exist).")>
    <Category("Function-Details")>
    Public Property PlotStyleName() As String
        Get
            Return pPlotStyleName
        End Get
        Set(value As String)
            ' The stored value is trimmed, so createLayout's check for an empty style name also
            ' treats whitespace-only input as empty.
            pPlotStyleName = value.Trim
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Viewport LayerName")>
    <Description("Name of Layer for the Viewport.")>
    <Category("Function-Details")>
    Public Property Viewport_LayerName() As String
        Get
            Return pViewportLayerName
        End Get
        Set(value As String)
            ' An empty name is accepted and makes createLayout leave the viewport on the current
            ' layer. A name containing a disallowed character only shows a message box, and the
            ' previous value is kept.
            If value.Trim.Length = 0 Then
                pViewportLayerName = value.Trim
            Else
                If value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                    MsgBox("Viewport LayerName contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    pViewportLayerName = value.Trim
                End If
            End If
        End Set
    End Property

    <Browsable(True)>
    <DisplayName("Scan XRefs")>
    <Description("Scan XRef's for titleblocks and borders" & vbNewLine _
                 & "XRef's ebenfalls nach Rahmen- und Schriftkopfblöcken durchsuchen.")>
    <Category("Function-Details")>
    Public Property ScanXRefs() As Boolean
        Get
            Return pScanXRefs
        End Get
        Set(value As Boolean)
            pScanXRefs = value
        End Set
    End Property

    ' retrieves all blockreferences with specified names and layers from an Autocad-Drawing within modelspace
    Private Function getBlockRefs(ByRef AcadDocED As Editor, ByRef TrAct As Transaction, BlockNames As String, LayerNames As String, MsgType As TORTERIOMessaging.MsgTypes) As ObjectIdCollection
        Dim SltBlData As ObjectIdCollection = Nothing
        Try
            ' select objects from modelspace
            Dim SltData As ObjectIdCollection = getSelectionSet_ByDynamicBlockNames(AcadDocED, TrAct, BlockNames, LayerNames, True, False, "")
            If SltData IsNot Nothing AndAlso SltData.Count > 0 Then
                ' An empty selection also comes back as Nothing, so callers have a single "nothing
                ' found" value to test.
                SltBlData = SltData
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error occured during selection of blocks '" & BlockNames & "' on layer '" & LayerNames & "' / Fehler bei Selektion von Blöcken ... auf Layern ...", ex, MsgType, False, Nothing)
            SltBlData = Nothing
        End Try
        Return SltBlData
    End Function


    ' Retrieves all block references with similar names and specified layers. Will follow XRef's if allowed.
    Private Function getBlockRefs2(ByRef AcadDocED As Editor, ByRef TrAct As Transaction, BlockNameFilter As String, LayerNameFilter As String) As ObjectIdCollection
        Dim sltBlockIDs As ObjectIdCollection = Nothing

        ' lookup block references in model space
        sltBlockIDs = getBlockRefs(AcadDocED, TrAct, BlockNameFilter, LayerNameFilter, CType(160, TORTERIOMessaging.MsgTypes))

        ' lookup block references in xrefs
        If pScanXRefs Then
            If sltBlockIDs Is Nothing Then sltBlockIDs = New ObjectIdCollection

            ' prepare filter criterias
            Dim BlockNames As String() = BlockNameFilter.Replace(",", ";").Split(New Char() {";"c}), LayerNames As String() = LayerNameFilter.Replace(",", ";").Split(New Char() {";"c})

            ' open block table for lookup
            Dim AcadBlockTabl As BlockTable = TrAct.GetObject(AcadDocED.Document.Database.BlockTableId, OpenMode.ForRead)

            ' loop through blocks in block table
            For Each BlockTableEntry As ObjectId In AcadBlockTabl
                If BlockTableEntry.IsValid AndAlso (BlockTableEntry.IsErased = False) Then

                    ' check if this is a block from an xref
                    Dim BlockTableEntryData As BlockTableRecord = TrAct.GetObject(BlockTableEntry, OpenMode.ForRead)
                    ' Only resolved attached or overlaid references are opened. Unresolved ones
                    ' have no database to read and are skipped quietly.
                    If (BlockTableEntryData.IsFromExternalReference OrElse BlockTableEntryData.IsFromOverlayReference) AndAlso BlockTableEntryData.IsResolved Then

                        ' open Xref-database and blockreference
                        Dim XRefDB As Database = BlockTableEntryData.GetXrefDatabase(True)
                        Dim XRefTransact As Transaction = Nothing
                        Try
                            ' activate db and open modelspace
                            XRefTransact = XRefDB.TransactionManager.StartTransaction
                            Dim XrefModelSpace As BlockTableRecord = getModelSpace(XRefTransact, XRefDB, OpenMode.ForRead)

                            ' loop thru all blockrefereces
                            For Each ObjId As ObjectId In XrefModelSpace
                                ' The DXF class name "INSERT" picks out block references before
                                ' any object is opened, so other entities in the reference's model
                                ' space cost no GetObject call.
                                If ObjId.IsValid AndAlso (ObjId.IsErased = False) AndAlso ObjId.ObjectClass.DxfName = "INSERT" Then
                                    Dim BlRef As BlockReference = TryCast(XRefTransact.GetObject(ObjId, OpenMode.ForRead), BlockReference)
                                    If BlRef IsNot Nothing Then

                                        ' store layer of blockreference if LayerName fits criteria
                                        Dim BlockLayerName As String = BlRef.Layer
                                        ' Names seen through a reference can carry a "reference|"
                                        ' prefix. Only the segment after the first bar is
                                        ' compared, so "Site|TITLE" is tested as "TITLE".
                                        If BlockLayerName.Contains("|") Then BlockLayerName = Split(BlockLayerName, "|")(1)

                                        ' store name of blockreference if BlockName fits criteria
                                        If CBoxToolsCAD.isStringPartOfList(BlockLayerName, LayerNames, False) Then
                                            ' The layer must match before the block name is
                                            ' resolved, which skips the name lookup for references
                                            ' on other layers. getBlockName is called with True
                                            ' for both dynamic and static blocks.
                                            Dim BlockRefName As String = getBlockName(XRefTransact, BlRef, True)
                                            If BlockRefName.Contains("|") Then BlockRefName = BlockRefName.Split(New Char() {"|"c})(1)

                                            ' store objid of blockreference if layer and blockname fit criteria
                                            If CBoxToolsCAD.isStringPartOfList(BlockRefName, BlockNames, False) Then sltBlockIDs.Add(BlRef.ObjectId)
                                        End If
                                    End If
                                End If
                            Next

                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error occured during scan of XRef '" & BlockTableEntryData.Name & "' / Fehler beim Durchsuchen der XRef", ex, CType(160, TORTERIOMessaging.MsgTypes), False, Nothing)
                        Finally
                            ' ensure transaction is disposed
                            If XRefTransact IsNot Nothing Then
                                XRefTransact.Dispose()
                                XRefTransact = Nothing
                            End If
                        End Try
                    End If
                End If
            Next
        End If

        ' ensure that ObjectIdCollection has at least 1 entry
        If sltBlockIDs IsNot Nothing AndAlso sltBlockIDs.Count <= 0 Then sltBlockIDs = Nothing
        ' A collection left empty after both searches is returned as Nothing, matching
        ' getBlockRefs.
        Return sltBlockIDs
    End Function


    ''' <summary>
    ''' Holds one border's model-space rectangle and the formulas resolved from its title block, and
    ''' turns them into a layout in createLayout.
    ''' </summary>
    Private Class myBorderBlock
        Private pBorderBlockID As ObjectId
        Private pTitleBlockID As ObjectId
        ''' <summary>
        ''' Geometric extents of the border in model-space units. They are used for the
        ''' point-in-border test, for the paper-size match and as the zoom window of the viewport.
        ''' </summary>
        Friend pExtents As New Extents3d
        Friend isAttDataFilled As Boolean = False
        ''' <summary>
        ''' Friend so that executeFunction can rewrite it with a numbered suffix when two borders
        ''' resolve to the same name.
        ''' </summary>
        Friend pFormula_LayoutName As String = ""
        Private pFormula_Scale As String = ""
        Private pFormula_PaperFormat As String = ""

        ''' <summary>
        ''' The extents are read once, while the caller's transaction is open. Later steps use this
        ''' copy and do not reopen the border.
        ''' </summary>
        Public Sub New(TrAct As Transaction, BlRefID As ObjectId)
            pBorderBlockID = BlRefID
            Dim BlRef As BlockReference = TrAct.GetObject(BlRefID, OpenMode.ForRead)
            pExtents = BlRef.GeometricExtents
        End Sub

        ''' <summary>
        ''' Bounds are inclusive, so a point exactly on the border edge counts as inside. Z is
        ''' ignored.
        ''' </summary>
        Friend Function isPointInBorder(Pnt As Point2d) As Boolean
            Dim bRet As Boolean = False
            If (Pnt.X >= pExtents.MinPoint.X) AndAlso (Pnt.X <= pExtents.MaxPoint.X) Then
                If (Pnt.Y >= pExtents.MinPoint.Y) AndAlso (Pnt.Y <= pExtents.MaxPoint.Y) Then bRet = True
            End If
            Return bRet
        End Function


        Friend Function assignTitleBlock(ByRef TrAct As Transaction, ByRef TitleBlockRef As BlockReference, DrawFuncObj As AcScriptObjects_LayoutsFromModel) As Boolean
            Dim bRet As Boolean = False

            ' define formulas
            pFormula_LayoutName = DrawFuncObj.Formula_LayoutName
            pFormula_Scale = DrawFuncObj.Formula_Scale
            pFormula_PaperFormat = DrawFuncObj.Formula_PaperFormat

            ' get attributes / on the fly
            If Not TitleBlockRef.AttributeCollection Is Nothing Then
                ' Every attribute is applied to all three formulas. Tags that do not appear leave
                ' the text unchanged, and a tag used twice in one formula has only its first token
                ' replaced.
                For Each AttId As ObjectId In TitleBlockRef.AttributeCollection
                    Dim ATref As AttributeReference = TrAct.GetObject(AttId, OpenMode.ForRead)
                    pFormula_LayoutName = replaceTextFromAtt(pFormula_LayoutName, ATref.Tag, ATref.TextString)
                    pFormula_Scale = replaceTextFromAtt(pFormula_Scale, ATref.Tag, ATref.TextString)
                    pFormula_PaperFormat = replaceTextFromAtt(pFormula_PaperFormat, ATref.Tag, ATref.TextString)
                Next
                isAttDataFilled = True
            ElseIf DrawFuncObj.Formula_LayoutName.Trim.Length + DrawFuncObj.Formula_PaperFormat.Trim.Length + DrawFuncObj.Formula_Scale.Trim.Length = 0 Then
                isAttDataFilled = True
            Else
                isAttDataFilled = False
            End If

            ' Only an accepted title block is recorded, and only then does the caller stop looking
            ' for another border for it.
            If isAttDataFilled Then
                pTitleBlockID = TitleBlockRef.ObjectId
                bRet = True
            End If

            Return bRet
        End Function


        Private Function replaceTextFromAtt(SourceText As String, AttTag As String, AttValue As String) As String
            Dim ModifiedText As String = SourceText

            ' Form1 is the whole-value token and Form2 the start of the partial token with
            ' position and length. Both are upper-cased, and the text is upper-cased only for
            ' searching, so tag matching ignores case.
            Dim Form1 As String = "<<ATT:" & AttTag.ToUpper & ">>", Form2 As String = "<<ATT:" & AttTag.ToUpper & ":"
            If ModifiedText.ToUpper.Contains(Form1) Then
                ' simple replacement
                Dim p1 As Int32 = ModifiedText.ToUpper.IndexOf(Form1), p2 As Int32 = p1 + Form1.Length + 1
                ' p1 is the zero-based index of the token, so Mid(text, 1, p1) is the text before
                ' it. p2 is the one-based position just after the token. "Sheet <<ATT:NO>>" with
                ' NO = "12" gives "Sheet 12".
                ModifiedText = Mid(ModifiedText, 1, p1) & AttValue & Mid(ModifiedText, p2)
            ElseIf ModifiedText.ToUpper.Contains(Form2) Then
                ' partial attvalue

                ' retrieve formulla elements for partial value
                Dim p1 As Int32 = ModifiedText.ToUpper.IndexOf(Form2), p2 As Int32 = p1 + Form2.Length + 1
                While Mid(ModifiedText, p2, 2) <> ">>"
                    p2 += 1
                    ' The search for the closing ">>" gives up after position 1000, which bounds
                    ' the loop when the token is never closed.
                    If p2 > 1000 Then Exit While
                End While
                Dim LenghtCriteriaArray As String() = Split(Mid(ModifiedText, p1 + 1, p2), ":")
                Dim StartPos As Int32 = Val(LenghtCriteriaArray(2)), Length As Int32 = 0
                ' The length part is optional. "<<ATT:TITLE:3>>" has no fourth element, so Length
                ' stays 0 and everything from position 3 on is used.
                If LenghtCriteriaArray.GetLength(0) >= 4 Then Length = Val(LenghtCriteriaArray(3).Replace(">>", ""))

                ' extract partial string from attribute value
                Dim PartialAttValue As String = AttValue
                ' A start position beyond the value keeps the full attribute value and logs a
                ' message instead of producing an empty string.
                If StartPos <= AttValue.Length Then
                    If Length > 0 Then
                        PartialAttValue = Mid(AttValue, StartPos, Length)
                    Else
                        PartialAttValue = Mid(AttValue, StartPos)
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("replaceTextFromAtt returns full string as the formula is not valid (string to short): '" & SourceText & "' / '" & Form2 & "'", Nothing, CType(255, TORTERIOMessaging.MsgTypes), False, Nothing)
                End If

                ' build result
                ModifiedText = Mid(ModifiedText, 1, p1) & PartialAttValue & Mid(ModifiedText, p2 + 2)
            End If

            Return ModifiedText
        End Function

        ''' <summary>
        ''' An empty name becomes the zero-padded layout number, so 3 gives "003". Each disallowed
        ''' character is replaced by "_" and the rest is kept as it is.
        ''' </summary>
        Private Function getLayoutName(LayoutIndex As Int32) As String
            Dim LayoutNameResulting As String = pFormula_LayoutName
            If LayoutNameResulting.Trim.Length = 0 Then
                LayoutNameResulting = Format(LayoutIndex, "000")
            ElseIf LayoutNameResulting.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                ' filter disallowed chars within the layoutname
                Dim Temp As String = LayoutNameResulting
                LayoutNameResulting = ""
                For Each CharAct As Char In Temp
                    If CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES.Contains(CharAct) Then
                        LayoutNameResulting += "_"
                    Else
                        LayoutNameResulting += CharAct
                    End If
                Next
            End If
            Return LayoutNameResulting
        End Function

        Private Function getPaperFormat() As String
            Return pFormula_PaperFormat
        End Function

        ''' <summary>
        ''' Returns the viewport custom scale as paper units per drawing unit. A scale text "1:50"
        ''' in a drawing in metres plotted in millimetres gives 1/50 * 1000 / 1 = 20, so one metre
        ''' of model space spans 20 mm on paper.
        ''' </summary>
        Private Function getScale(ByRef AcadDocDB As Database, ByRef LayoutCOM As AcadLayout) As Double
            Dim Scale As Double = 1.0#
            If pFormula_Scale.Trim.Length > 0 Then
                ' get papersize scale factor from string
                Dim ScalePaper As Double = 1.0#
                ' Text without ":" leaves the paper ratio at 1. Commas are turned into dots before
                ' Val, so "1:2,5" reads as 1/2.5. A zero second value also leaves the ratio at 1.
                If pFormula_Scale.Contains(":") Then
                    Dim ScaleArr As String() = pFormula_Scale.Split(":"c)
                    Dim Val1 As Double = Val(ScaleArr(0).Replace(",", ".")), Val2 As Double = Val(ScaleArr(1).Replace(",", "."))
                    If Val2 <> 0 Then ScalePaper = Val1 / Val2
                End If

                ' get drawingscale factor from drawing-units (to mm)
                Dim ScaleDrawing As Double = 1.0#
                ' Converts one drawing unit to millimetres from INSUNITS. Units not listed keep
                ' the factor 1, the same as millimetres.
                Select Case AcadDocDB.Insunits
                    Case UnitsValue.Millimeters : ScaleDrawing = 1.0#
                    Case UnitsValue.Centimeters : ScaleDrawing = 10.0
                    Case UnitsValue.Decimeters : ScaleDrawing = 100.0#
                    Case UnitsValue.Meters : ScaleDrawing = 1000.0#
                    Case UnitsValue.Kilometers : ScaleDrawing = 1000000.0#
                    Case UnitsValue.Feet : ScaleDrawing = 304.8
                    Case UnitsValue.Inches : ScaleDrawing = 25.4
                    Case UnitsValue.Yards : ScaleDrawing = 914.4028
                    Case UnitsValue.Miles : ScaleDrawing = 1609347.1
                    Case UnitsValue.Undefined : ScaleDrawing = 1
                End Select

                ' get paperformat scale-factor from paperunits used (to mm)
                Dim ScalePlot As Double = 1.0#
                ' Paper units are converted to millimetres in the same way, so the ratio works for
                ' both metric and imperial paper.
                Select Case LayoutCOM.PaperUnits
                    Case AcPlotPaperUnits.acInches : ScalePlot = 25.4
                    Case AcPlotPaperUnits.acMillimeters : ScalePlot = 1.0#
                    Case AcPlotPaperUnits.acPixels : ScalePlot = 11.811023622047244
                End Select
                ' A result of 0, for example from "0:50", falls back to 1.
                Scale = (ScalePaper * ScaleDrawing) / ScalePlot
                If Scale = 0 Then Scale = 1.0#
            End If
            Return Scale
        End Function

        ''' <summary>
        ''' Returns -1 when an exception occurs, 0 when the layout is skipped (it already exists,
        ''' the plotter configuration is missing or no paper fits) and 1 when the layout is created.
        ''' NextLayoutNumber only names borders without a name, and LayoutSize is the border
        ''' rectangle used for paper matching.
        ''' </summary>
        Friend Function createLayout(AcadDoc As Document, PlotterName As String, PlotStyleName As String, ViewportLayerName As String, NextLayoutNumber As Int32, ByVal LayoutSize As Extents3d, OverWriteLayouts As Boolean, ErrMsgType As TORTERIOMessaging.MsgTypes) As Int32
            ' -1       Error occured, did not work
            ' 0        layout not created, cancel requested by user / due to error during selection
            ' 1        layout created

            Dim iRet As Int32 = -1, w As Double, h As Double
            ' The name is worked out before any change to the drawing, so messages for skipped
            ' layouts can show it.
            Dim LayoutName As String = getLayoutName(NextLayoutNumber)

            ' Start the work...
            Dim AcadDocCOM As AcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
            Dim Acad As IAcadApplication = AcadDocCOM.Application
            ' Both display preferences and PLOTOFFSET are application or document wide. Their old
            ' values are captured here and restored in Finally, so a failure part way through
            ' still puts them back.
            Dim bOldLayoutShowPlotSetup As Boolean = Acad.Preferences.Display.LayoutShowPlotSetup, bOldLayoutCreateViewport As Boolean = Acad.Preferences.Display.LayoutCreateViewport, OldPlotOffset As Int32 = AcadDocCOM.GetVariable("PLOTOFFSET")    ' de: Werte für Ändernung zurücksetzen (ob vorhandenes Layout verändert wird, Plotoffset zurücksetzen)
            Acad.Preferences.Display.LayoutShowPlotSetup = False    ' no plotsetup-dialog for new layouts
            Acad.Preferences.Display.LayoutCreateViewport = False    ' no default viewport for new layouts
            AcadDocCOM.SetVariable("PLOTOFFSET", 1)
            Try
                AcadDocCOM.ActiveSpace = AcActiveSpace.acModelSpace

                ' overwrite layout / or not
                Dim cancelled As Boolean = False
                ' Switching to model space and then to the "Model" layout before deleting keeps
                ' the layout being replaced from being the active one.
                Dim LayoutId As ObjectId = LayoutManager.Current.GetLayoutId(LayoutName)
                If LayoutId.IsValid AndAlso LayoutId.IsErased = False Then
                    If OverWriteLayouts Then
                        ' overwrite
                        LayoutManager.Current.CurrentLayout = "Model"
                        LayoutManager.Current.DeleteLayout(LayoutName)
                    Else
                        ' leave existing layout untouched, abort new layout creation
                        cancelled = True
                    End If
                End If
                If cancelled Then
                    ' leave existing layout untouched, abort new layout creation
                    TORTERIOMessaging.MessageAdd2("Error occured during creation of Layout '" & LayoutName & "', Layout already exists." & vbNewLine _
                                             & "Fehler bei Erstellung von Layouts (Layout existiert bereits)." & vbNewLine _
                                             & "Function cancelled!", Nothing, ErrMsgType, False, Nothing)
                    iRet = 0
                ElseIf Not doesPrinterConfigExist(PlotterName) Then
                    TORTERIOMessaging.MessageAdd2("Error occured during creation of Layout '" & LayoutName & "', PlotterConfig '" & PlotterName & "' does not exist." & vbNewLine _
                                             & "Fehler bei Erstellung von Layouts (Plotter-Konfig existiert nicht)" & vbNewLine _
                                             & "Function cancelled!", Nothing, ErrMsgType, False, Nothing)
                    iRet = 0
                Else
                    ' Continue with new Layout.
                    Dim LayNeu As ObjectId = LayoutManager.Current.CreateLayout(LayoutName)
                    Dim LayoutCOM As AcadLayout = Nothing

                    ' set propeties of the new Layout in the new activate layout
                    Dim LayTr As Transaction = Nothing
                    ' A short transaction is used only to reach the COM layout object behind the
                    ' new database layout. All further settings go through that COM object.
                    Try
                        LayTr = AcadDoc.Database.TransactionManager.StartTransaction
                        Dim LayNeuDBEntity As Layout = LayTr.GetObject(LayNeu, OpenMode.ForRead)
                        LayoutCOM = LayNeuDBEntity.AcadObject
                    Catch ex As Exception
                        Debug.Print("something failed to activate transaction")
                    Finally
                        If LayTr IsNot Nothing Then
                            LayTr.Dispose()
                            LayTr = Nothing
                        End If
                    End Try

                    ' set properties for layout
                    LayoutCOM.RefreshPlotDeviceInfo()
                    ' Assigning the device can fail for some configurations. The error is ignored,
                    ' and device information is refreshed again so that the media list below
                    ' belongs to the device that is actually set.
                    If LayoutCOM.ConfigName <> PlotterName Then
                        Try
                            LayoutCOM.ConfigName = PlotterName
                        Catch ex As Exception
                        End Try
                    End If
                    LayoutCOM.RefreshPlotDeviceInfo()

                    ' set canonical paperformat
                    Dim PaperFormat As String = getPaperFormat()
                    Dim PaperFormatSet As Boolean = False
                    Dim CanonicalMediaNames As String() = CType(LayoutCOM.GetCanonicalMediaNames, String())
                    ' With a paper format text, the first media whose localized name equals that
                    ' text exactly is chosen. Orientation then follows the media's own width and
                    ' height: wider than high plots at 0 degrees, otherwise at 90.
                    If PaperFormat.Trim.Length > 0 Then
                        ' find paper that fits best to paperformat string from MtextFormel
                        ' get role/ideal size for paper
                        Dim p1 As Double = LayoutSize.MaxPoint.X - LayoutSize.MinPoint.X + LayoutSize.MaxPoint.Y - LayoutSize.MinPoint.Y
                        Dim pRatio As Double = (LayoutSize.MaxPoint.X - LayoutSize.MinPoint.X) / (LayoutSize.MaxPoint.Y - LayoutSize.MinPoint.Y)
                        ' p1 and pRatio are worked out in this branch as well, but only the name
                        ' comparison decides which media is chosen.
                        For Each MediaName As String In CanonicalMediaNames
                            ' set paperformat, derived from titleblock-data
                            If LayoutCOM.GetLocaleMediaName(MediaName) = PaperFormat Then
                                If LayoutCOM.CanonicalMediaName <> MediaName Then
                                    Try
                                        LayoutCOM.CanonicalMediaName = MediaName
                                    Catch ex As Exception
                                    End Try
                                End If

                                LayoutCOM.GetPaperSize(w, h)
                                If w > h Then
                                    If LayoutCOM.PlotRotation <> AcPlotRotation.ac0degrees Then
                                        Try
                                            LayoutCOM.PlotRotation = AcPlotRotation.ac0degrees
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    If LayoutCOM.PlotRotation <> AcPlotRotation.ac90degrees Then
                                        Try
                                            LayoutCOM.PlotRotation = AcPlotRotation.ac90degrees
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                                PaperFormatSet = True
                                Exit For
                            End If

                        Next

                    Else
                        ' no paper format defined
                        ' get role/ideal size for paper
                        Dim p1 As Double = LayoutSize.MaxPoint.X - LayoutSize.MinPoint.X + LayoutSize.MaxPoint.Y - LayoutSize.MinPoint.Y
                        Dim pRatio As Double = (LayoutSize.MaxPoint.X - LayoutSize.MinPoint.X) / (LayoutSize.MaxPoint.Y - LayoutSize.MinPoint.Y)

                        ' check dimension of each available paper
                        For Each MediaName As String In CanonicalMediaNames

                            ' activate and check paper
                            LayoutCOM.CanonicalMediaName = MediaName
                            ' Without a paper format, each media is made current and measured. It
                            ' matches when the border's width plus height and its aspect ratio
                            ' both lie within 0.25 of the paper's, so the border must be drawn at
                            ' paper size in paper units.
                            LayoutCOM.GetPaperSize(w, h)
                            ' Example: a border 420 x 297 gives p1 = 717 and a ratio of about
                            ' 1.414. A sheet of 420 x 297 matches, while a sheet of 297 x 420
                            ' fails the ratio test.
                            Dim p2 As Double = w + h, pRatio2 As Double = w / h, DimensionTolerance As Double = 0.25
                            If Math.Abs(p2 - p1) < DimensionTolerance Then
                                If Math.Abs(pRatio - pRatio2) < DimensionTolerance Then

                                    ' paper matches orientation and scale
                                    ' finish job
                                    PaperFormatSet = True
                                    If w > h Then
                                        LayoutCOM.PlotRotation = AcPlotRotation.ac0degrees
                                    Else
                                        LayoutCOM.PlotRotation = AcPlotRotation.ac90degrees
                                    End If
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' check for standard A-Format
                    If (PaperFormatSet = False) AndAlso (PaperFormat.ToUpper Like "A?") AndAlso "012345".Contains(Mid(PaperFormat, 2)) Then
                        ' paper ist of any A-format, check for A-format

                        For Each MediaName As String In CanonicalMediaNames

                            ' activate media and retrieve dimensions
                            If LayoutCOM.CanonicalMediaName <> MediaName Then
                                Try
                                    LayoutCOM.CanonicalMediaName = MediaName
                                Catch ex As Exception
                                End Try
                            End If
                            ' Fallback for format texts of the form "A" plus one digit that named
                            ' no media directly. Each media is measured and its width plus height
                            ' is compared within 0.25 to the value given for that A size.
                            LayoutCOM.GetPaperSize(w, h)
                            Dim Pcircum As Double = w + h, PTolerance As Double = 0.25

                            ' check for sizes
                            Select Case PaperFormat.ToUpper
                                ' The case labels cover A0 to A4 only. Any other format text that
                                ' reaches this point never sets PaperFormatSet and ends in the
                                ' deletion below.
                                Case "A0" : If (Math.Abs(Pcircum - 2030.0) < PTolerance) Then PaperFormatSet = True
                                Case "A1" : If (Math.Abs(Pcircum - 1435.0) < PTolerance) Then PaperFormatSet = True
                                Case "A2" : If (Math.Abs(Pcircum - 1014.0) < PTolerance) Then PaperFormatSet = True
                                Case "A3" : If (Math.Abs(Pcircum - 717.0) < PTolerance) Then PaperFormatSet = True
                                Case "A4" : If (Math.Abs(Pcircum - 507.0) < PTolerance) Then PaperFormatSet = True
                            End Select

                            ' check orientation
                            If PaperFormatSet Then
                                If w > h Then
                                    If LayoutCOM.PlotRotation <> AcPlotRotation.ac0degrees Then
                                        Try
                                            LayoutCOM.PlotRotation = AcPlotRotation.ac0degrees
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Else
                                    If LayoutCOM.PlotRotation <> AcPlotRotation.ac90degrees Then
                                        Try
                                            LayoutCOM.PlotRotation = AcPlotRotation.ac90degrees
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    ' A layout with no usable paper is deleted again, so the drawing keeps no
                    ' half-configured layout and the caller counts it as skipped.
                    If PaperFormatSet = False Then
                        ' delete layout if no approriate paperformat found
                        TORTERIOMessaging.MessageAdd2("Error occured during creation of Layout '" & LayoutName & "', Paper-Format '" & PaperFormat & "' not available for Plotter '" & PlotterName & "'." & vbNewLine _
                                                & "Fehler bei Erstellung von Layout, Papierformat nicht für den angegebenen Plotter verfügbar." & vbNewLine _
                                                & "Function cancelled!", Nothing, ErrMsgType, False, Nothing)
                        iRet = 0
                        LayoutCOM.Delete()
                    Else
                        'Print units: Provide Millimiters/Inches for Plot-Margins
                        If AcadDoc.Database.Measurement = MeasurementValue.Metric Then
                            ' Paper units follow the drawing's MEASUREMENT setting, metric giving
                            ' millimetres. Failures while setting them are ignored.
                            If LayoutCOM.PaperUnits <> AcPlotPaperUnits.acMillimeters Then
                                Try
                                    LayoutCOM.PaperUnits = AcPlotPaperUnits.acMillimeters
                                Catch ex As Exception
                                End Try
                            End If
                        Else
                            If LayoutCOM.PaperUnits <> AcPlotPaperUnits.acInches Then
                                Try
                                    LayoutCOM.PaperUnits = AcPlotPaperUnits.acInches
                                Catch ex As Exception
                                End Try
                            End If
                        End If

                        ' set rotation and other defaults for plotsetup
                        LayoutCOM.PlotWithLineweights = True
                        ' Plotting the layout extent makes the plot follow the sheet rather than a
                        ' window or the display.
                        If LayoutCOM.PlotType <> AcPlotType.acLayout Then
                            Try
                                LayoutCOM.PlotType = AcPlotType.acLayout
                            Catch ex As Exception
                            End Try
                        End If

                        ' set sheeStyle
                        If PlotStyleName.Trim.Length > 0 Then
                            ' A style sheet that cannot be assigned is reported and the layout is
                            ' kept, plotting without that style.
                            Try
                                LayoutCOM.StyleSheet = PlotStyleName
                                LayoutCOM.PlotWithPlotStyles = True
                            Catch ex As Exception
                                TORTERIOMessaging.MessageAdd2("Error assigning PlotStyle to Layout '" & PlotStyleName & "', no PlotStyle assigned now!" & vbNewLine _
                                                         & "Fehler bei Zuweisung von Plotstil zu Layout, kein Plotstil zugeordnet.", ex, ErrMsgType, False, Nothing)
                            End Try
                        End If

                        ' set the new layout active
                        AcadDocCOM.ActiveLayout = LayoutCOM

                        ' The new layout must be active and in paper space before
                        ' PaperSpace.AddPViewport, which works on the active layout.
                        AcadDocCOM.ActiveSpace = AcActiveSpace.acPaperSpace
                        AcadDocCOM.Regen(AcRegenType.acAllViewports)

                        ' Add a new viewport
                        Dim PViewport As AcadPViewport = Nothing
                        ' The viewport covers the whole sheet with its corner at the origin. For a
                        ' 90-degree rotation width and height are swapped, so a 297 x 420 media
                        ' gives a 420 x 297 viewport centred at (210, 148.5).
                        If LayoutCOM.PlotRotation = AcPlotRotation.ac0degrees Then
                            Dim cnr As Double() = {w / 2, h / 2, 0}
                            PViewport = AcadDocCOM.PaperSpace.AddPViewport(cnr, w, h)
                        Else
                            Dim cnr As Double() = {h / 2, w / 2, 0}
                            PViewport = AcadDocCOM.PaperSpace.AddPViewport(cnr, h, w)
                        End If

                        ' set layer for viewport
                        If ViewportLayerName.Trim.Length > 0 Then
                            ' An existing layer is used, and a missing one is created. If creation
                            ' fails the viewport stays on the current layer and only a message is
                            ' written.
                            Dim LayerC As AcadLayer = Nothing
                            Try
                                LayerC = AcadDocCOM.Layers.Item(ViewportLayerName)
                            Catch ex As Exception
                            End Try
                            If LayerC Is Nothing Then
                                Try
                                    LayerC = AcadDocCOM.Layers.Add(ViewportLayerName)
                                Catch ex As Exception
                                    TORTERIOMessaging.MessageAdd2("Error creating layer for viewport '" & ViewportLayerName & "', current Layer was used instead!" & vbNewLine _
                                                             & "Fehler bei Erstellung von Layer für Ansichtsfenster, aktueller Layer ersatzweise verwendet.", ex, ErrMsgType, False, Nothing)
                                End Try
                            End If
                            If LayerC IsNot Nothing Then PViewport.Layer = LayerC.Name
                        End If

                        ' activate viewport
                        With PViewport
                            ' The viewport is switched on and left unlocked so that the zoom and
                            ' scale changes below can act on its view.
                            .Display(True)
                            .ViewportOn = True
                            .DisplayLocked = False
                        End With

                        ' activate modelspace inside viewport
                        AcadDocCOM.MSpace = True
                        ' Entering model space through the new viewport makes the following zoom
                        ' apply to the viewport instead of the sheet.
                        AcadDocCOM.ActivePViewport = PViewport

                        ' Use standard zoom to set the viewports' outer rectangle to these points
                        Acad.ZoomWindow(pExtents.MinPoint.ToArray, pExtents.MaxPoint.ToArray)
                        ' A scale formula from the title block sets the viewport's scale.
                        If pFormula_Scale.Trim.Length > 0 Then PViewport.CustomScale = getScale(AcadDoc.Database, LayoutCOM)

                        ' set scale to adjusted paperformat
                        Try
                            ' The new viewport gets the drawing's current annotation scale, found
                            ' by name in the annotation-scale context collection. Any failure is
                            ' swallowed, and the layout is still completed.
                            LayTr = AcadDoc.Database.TransactionManager.StartTransaction
                            Dim OcxMng As ObjectContextManager = AcadDoc.Database.ObjectContextManager
                            If OcxMng IsNot Nothing Then
                                Dim OcxColASI As ObjectContextCollection = OcxMng.GetContextCollection("ACDB_ANNOTATIONSCALES")
                                If OcxColASI IsNot Nothing Then
                                    For Each OcxEntry As ObjectContext In OcxColASI
                                        If OcxEntry.Name = AcadDoc.Database.Cannoscale.Name Then
                                            ' The COM handle is a hexadecimal string, so "&h" is
                                            ' prefixed before CLng converts it. The viewport is
                                            ' then opened for write by that handle.
                                            Dim ViewportDB As Viewport = CType(getObjectByHandle(LayTr, AcadDoc.Database, CLng("&h" & PViewport.Handle), OpenMode.ForWrite), Viewport)
                                            ViewportDB.AnnotationScale = CType(OcxEntry, AnnotationScale)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                            LayTr.Commit()
                        Catch ex As Exception
                        Finally
                            If LayTr IsNot Nothing Then
                                LayTr.Dispose()
                                LayTr = Nothing
                            End If
                        End Try

                        ' back to Paperspace, zoom extents and set display info an plotoffset
                        AcadDocCOM.MSpace = False    ' back to PaperSpace
                        ' Plot margins are read only after returning to paper space. The plot
                        ' origin is set to the negated lower-left margin so that the paper-space
                        ' origin lines up with the paper edge, with PLOTOFFSET set to 1 for this
                        ' run.
                        Acad.ZoomExtents()
                        Dim PlotMargins As Object = Nothing, PlotMargins2 As Object = Nothing
                        LayoutCOM.GetPaperMargins(PlotMargins, PlotMargins2)
                        LayoutCOM.PlotOrigin = New Double() {(-1) * CType(PlotMargins, Double())(0), (-1) * CType(PlotMargins, Double())(1)}
                        Acad.ZoomExtents()
                        AcadDocCOM.Regen(AcRegenType.acActiveViewport)

                        ' ready
                        iRet = 1
                    End If
                End If

            Catch ex As Exception
                ' Any exception in the layout steps leads here and gives -1, even when a layout
                ' has already been created or an old one deleted.
                TORTERIOMessaging.MessageAdd2("Error occured during creation of Layout / Fehler bei Erstellung von Layout.", ex, ErrMsgType, False, Nothing)
                iRet = -1
            Finally
                ' Put back settings to how they were before we came here.
                AcadDocCOM.SetVariable("PLOTOFFSET", OldPlotOffset)
                ' Restores the saved preferences and PLOTOFFSET on every exit, including the early
                ' returns with 0.
                Acad.Preferences.Display.LayoutShowPlotSetup = bOldLayoutShowPlotSetup
                Acad.Preferences.Display.LayoutCreateViewport = bOldLayoutCreateViewport
            End Try

            ' return success info
            Return iRet

        End Function

        ''' <summary>
        ''' Looks for the configuration file by name in every folder of the printer configuration
        ''' search path, at the top level only. "DWG to PDF" and "dwg to pdf.pc3" both become "/DWG
        ''' TO PDF.PC3" before the comparison.
        ''' </summary>
        Private Function doesPrinterConfigExist(PrinterPC3name As String) As Boolean
            Dim bRet As Boolean = False
            ' The last name and result are cached on this border object, so a second call with the
            ' same name returns at once without scanning the folders.
            If pLastPC3searched = PrinterPC3name Then
                bRet = pLastPC3found
            Else
                ' prepare filtername
                Dim FilterName As String = PrinterPC3name.Trim.ToUpper
                If Not FilterName.EndsWith(".PC3") Then FilterName = FilterName & ".PC3"

                ' loop thru all folders containing plotterconfigs
                Dim PlotConfigFolders As String() = CType(TORTERIOAcConn.AcadAppCOM, IAcadApplication).Preferences.Files.PrinterConfigPath.Split(New Char() {";"c})
                For Each FolderName As String In PlotConfigFolders

                    ' check folders for files
                    For Each PC3FileFound As String In My.Computer.FileSystem.GetFiles(FolderName, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.PC3"})
                        ' Backslashes are turned into slashes and a leading "/" is required, so
                        ' only a whole file name matches and a longer name that merely ends the
                        ' same way does not.
                        bRet = PC3FileFound.ToUpper.Replace("\", "/").Contains("/" & FilterName)

                        ' stop looking if file found
                        If bRet Then Exit For
                    Next

                    ' stop looking if file found
                    If bRet Then Exit For
                Next
            End If

            ' The cache is updated after both a hit and a miss, so the next call for the same name
            ' also skips the folder scan.
            pLastPC3searched = PrinterPC3name
            pLastPC3found = bRet

            Return bRet
        End Function
        Private pLastPC3searched As String = ""
        Private pLastPC3found As Boolean = False


    End Class


End Class
