' Creates closed boundary curves around block insertions by driving AutoCAD's command-line
' BOUNDARY command once for each selected block. executeFunction collects block references and
' border curves through layer and name filters. It turns each block into a start point with
' getInsPnt, hides those blocks, switches the current layer to the destination, then commits and
' releases the document before calling getBoundary for each point. getBoundary zooms to the point
' with zoomCenter, builds the boundary set from border-layer curves inside a crossing window of
' the same size, and erases results outside the optional area range. Afterwards the saved layer
' and block visibility are restored and the valid/failed counts are reported.
Imports System.ComponentModel
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Internal
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Every setting lives in a private field that a browsable property further down reads and writes,
''' so an instance carries its whole configuration.
''' </summary>
<Serializable()>
Public Class AcScriptObjects__BoundaryByBlock
    Inherits CBoxBase

    ''' <summary>
    ''' Layer wildcard pattern for border curves. Alternatives are separated by ';', which
    ''' executeFunction turns into ',' before the pattern goes to the selection and into the LISP
    ''' filter built in getBoundary.
    ''' </summary>
    Private pBorderLayerFilter As String = "*" 'default all layers
    Private pBlockLayerFilter As String = "*" 'default all layers
    ''' <summary>
    ''' Block name wildcard pattern, handled the same way as the layer filters: empty becomes '*'
    ''' and ';' becomes ','.
    ''' </summary>
    Private pBlockNameFilter As String = "*" 'default all blocks
    ''' <summary>
    ''' Attribute tag whose text position replaces the insertion point as the base; empty means the
    ''' block insertion point itself is used.
    ''' </summary>
    Private pBlockInsFromAtt As String = ""
    ''' <summary>
    ''' Offsets along the block's own X and Y axes, rotated by the block rotation in getInsPnt
    ''' before being added to the base point.
    ''' </summary>
    Private pBoundaryBaseDeltaX As Double = 0
    Private pBoundaryBaseDeltaY As Double = 0
    ''' <summary>
    ''' Side length of the square view and of the crossing selection window used for each point in
    ''' getBoundary; the ZoomWidth setter keeps it above zero.
    ''' </summary>
    Private pZoomWidth As Double = 20
    ''' <summary>
    ''' Empty keeps the drawing's current layer as the destination for new boundaries.
    ''' </summary>
    Private pDestLayerName As String = ""
    ''' <summary>
    ''' Area limits for accepted boundaries. Any value of zero or below disables that limit; -1 is
    ''' only the default.
    ''' </summary>
    Private pDestAreaFilterMIN As Double = -1
    Private pDestAreaFilterMAX As Double = -1

    ''' <summary>
    ''' Each localized text here picks German when the short language code starts with DE, in any
    ''' letter case, and English otherwise.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Umgrenzung zu Blockeinfügepunkt erstellen"
            Else
                Return "Boundary creation based on block insertion point"
            End If
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine &
                   "Umgrenzung zu Blockeinfügepunkt erstellen"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine &
                 "Boundary creation based on block insertion point"
            End If
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            AcScriptItemEnabled = True
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Umgrenzung zu Blockeinfügepunkt erstellen"
            Else
                Return "Boundary creation based on block insertion point"
            End If
        End Get
    End Property

    Public Overloads Overrides Function AcScriptItemDescriptionsLong() As String
        Dim DEF_LongDescription As String = ""

        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            DEF_LongDescription = "Diese Funktion erstellt eine Umgrenzung basierend auf Block-Einfügepunkt."
            DEF_LongDescription += vbNewLine
            DEF_LongDescription += vbNewLine + "Elemente für Grenzauswahl und Blockauswahl sind über Filter wählbar."
        Else
            DEF_LongDescription = "This function creates a boundary based on a block-insertion point."
            DEF_LongDescription += vbNewLine
            DEF_LongDescription += vbNewLine +
                   "Objects to find boundaries and to select blocks are defined by filters."
        End If

        Return DEF_LongDescription
    End Function

    Public Overloads Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-06-02"
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-06-02"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Performs no setup and always reports success, because nothing inside the Try can fail.
    ''' </summary>
    Public Overloads Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RetBool As Boolean = False

        Try
            RetBool = True
        Catch ex As Exception
        End Try

        Return RetBool
    End Function

#Region "Tools"
    ''' <summary>
    ''' Returns False when the module is not activated, when no block or no border curve matches the
    ''' filters, when no block yields a start point, or when an exception occurs. Otherwise it
    ''' returns True even if every single boundary failed; that outcome then shows only in the
    ''' valid/failed counts.
    ''' </summary>
    Public Overloads Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim RetBool As Boolean = True

        If MyBase.IsActivated([Assembly].GetExecutingAssembly) = False Then
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & [Assembly].GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            RetBool = False
            Return RetBool
        End If

        ' Empty filters fall back to '*', and ';' separators become ',', the alternative separator
        ' of AutoCAD wildcard patterns. For example, 'WALL;DOOR*' becomes 'WALL,DOOR*'.
        Dim BorderFilter As String = ""
        If RetBool Then
            If String.IsNullOrEmpty(pBorderLayerFilter) Then
                BorderFilter = "*"
            Else
                BorderFilter = pBorderLayerFilter.Replace(";", ",")
            End If
        End If
        Dim BlockLayerFilter As String = ""
        If RetBool Then
            If String.IsNullOrEmpty(pBlockLayerFilter) Then
                BlockLayerFilter = "*"
            Else
                BlockLayerFilter = pBlockLayerFilter.Replace(";", ",")
            End If
        End If
        Dim BlockNameFilter As String = ""
        If RetBool Then
            If String.IsNullOrEmpty(pBlockNameFilter) Then
                BlockNameFilter = "*"
            Else
                BlockNameFilter = pBlockNameFilter.Replace(";", ",")
            End If
        End If

        If RetBool Then
            Dim AcTrans As Transaction = Nothing
            Dim AcDocLock As DocumentLock = Nothing
            Try
                ' This lock and the first transaction cover only the selection and preparation
                ' phase; both are closed before any command is sent.
                AcDocLock = AcadDoc.LockDocument
                AcTrans = AcadDoc.Database.TransactionManager.StartTransaction
                Dim AcBTR As BlockTableRecord = TORTERIOAcTools.getModelSpace(AcTrans, AcadDoc.Database, OpenMode.ForWrite)

                ' The destination defaults to the current layer and is replaced only when a layer
                ' name is configured and createLayer returns a valid id.
                Dim DestLayer As ObjectId = AcadDoc.Database.Clayer
                If Not String.IsNullOrEmpty(pDestLayerName) Then
                    Dim RetLayerID As ObjectId = CBoxToolsCAD.createLayer(AcTrans, AcadDoc.Database, pDestLayerName, False)
                    If RetLayerID.IsValid Then
                        DestLayer = RetLayerID
                    End If
                End If

                Dim BlockSel As ObjectIdCollection = Nothing
                If RetBool Then
                    ' Block references matched by both name and layer. An empty or missing
                    ' selection stops the run with a message before any border curves are
                    ' selected.
                    Dim BlockSelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, BlockNameFilter, BlockLayerFilter, True, False, "")
                    If Not (BlockSelSet Is Nothing) AndAlso BlockSelSet.GetObjectIds.Length > 0 Then
                        BlockSel = New ObjectIdCollection(BlockSelSet.GetObjectIds)
                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Blockeinfügungen entsprechend Layernamen/Blocknamen gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No block-insertions found based on filter for layernames/blocknames.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        RetBool = False
                    End If
                End If

                Dim BorderSel As ObjectIdCollection = Nothing
                If RetBool Then
                    ' Border curves on layers matching BorderFilter. Here the selection only
                    ' decides whether the run continues; the boundary set actually used is rebuilt
                    ' for each point inside getBoundary from the same layer filter.
                    BorderSel = TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", BorderFilter, True, False, True, False, False, False)
                    If BorderSel Is Nothing OrElse BorderSel.Count <= 0 Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Grenzen entsprechend Layernamenfilter gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No border-curves found based on filter.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        RetBool = False
                    End If
                End If

                Dim Bases As Point3dCollection = New Point3dCollection
                If RetBool Then
                    Dim CurvesToMakeBoundary As DBObjectCollection = New DBObjectCollection

                    For Each BorderID As ObjectId In BorderSel
                        If BorderID.IsValid AndAlso Not BorderID.IsErased Then
                            Dim BordCurve As Curve = TryCast(AcTrans.GetObject(BorderID, OpenMode.ForRead), Curve)
                            If Not BordCurve Is Nothing Then
                                CurvesToMakeBoundary.Add(BordCurve)
                            End If
                        End If
                    Next
                    ' Each block that yields a start point adds one entry to Bases and is hidden.
                    ' Blocks that fail getInsPnt stay visible and are not traced.
                    For Each BlockID As ObjectId In BlockSel
                        If BlockID.IsValid AndAlso Not BlockID.IsErased Then
                            Dim TextPnt As Point3d
                            If getInsPnt(AcTrans, BlockID, TextPnt) Then
                                Bases.Add(TextPnt)

                                ' set visibility of block to invisible, to connect boundary on block-points would lead to problems
                                Dim BR As BlockReference = AcTrans.GetObject(BlockID, OpenMode.ForWrite)
                                BR.Visible = False
                            End If
                        End If
                    Next

                    ' If no block produced a start point, for instance because none carries the
                    ' attribute named in BlockInsFromAtt, the run ends here with a message.
                    If BorderSel Is Nothing OrElse BorderSel.Count <= 0 Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültigen Grenzen gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid border-curves found.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        RetBool = False
                    ElseIf Bases Is Nothing OrElse Bases.Count <= 0 Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültigen Punkte von Blöcken gefunden", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid points from block-insertions found.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        RetBool = False
                    End If
                End If

                ' The previous current layer is saved so it can be restored after tracing.
                ' Switching to DestLayer makes BOUNDARY place its new curves on that layer.
                Dim OldLayer As ObjectId = AcadDoc.Database.Clayer
                If RetBool Then
                    AcadDoc.Database.Clayer = DestLayer
                End If

                ' Committing here makes the hidden blocks and the layer switch effective before
                ' any command is sent to the document. Setting both objects to Nothing stops the
                ' Finally block from disposing them a second time.
                AcTrans.Commit()
                AcTrans.Dispose()
                AcTrans = Nothing
                AcDocLock.Dispose()
                AcDocLock = Nothing

                Dim ValidCnt As Integer = 0
                Dim InvalidCnt As Integer = 0

                If RetBool Then
                    For Each Pnt As Point3d In Bases
                        ' One BOUNDARY attempt per start point. A Null id, caused either by no new
                        ' entity or by an area-filter rejection, counts as failed; two blocks at
                        ' the same point produce two attempts.
                        Dim RetCurveID As ObjectId = getBoundary(AcadDoc, Pnt, BorderFilter)
                        If RetCurveID.IsValid Then
                            ValidCnt += 1
                        Else
                            InvalidCnt += 1
                        End If
                    Next
                End If


                ' A second lock and transaction restore the saved layer and set every block in
                ' BlockSel visible again, including blocks that gave no start point.
                If RetBool Then
                    ' set layer back

                    AcDocLock = AcadDoc.LockDocument
                    AcTrans = AcadDoc.Database.TransactionManager.StartTransaction
                    AcadDoc.Database.Clayer = OldLayer
                    'set visibility of block to visible, 
                    For Each iID As ObjectId In BlockSel
                        Dim BR As BlockReference = AcTrans.GetObject(iID, OpenMode.ForWrite)
                        BR.Visible = True
                    Next

                    AcTrans.Commit()
                    AcTrans.Dispose()
                    AcTrans = Nothing
                    AcDocLock.Dispose()
                    AcDocLock = Nothing

                End If

                If RetBool Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOAcConn.AcSendMessage("Umgrenzungen erstellt/verfehlt: " & ValidCnt.ToString & "/" & InvalidCnt.ToString, True, False, True)
                    Else
                        TORTERIOAcConn.AcSendMessage("Boundaries created valid/failed: " & ValidCnt.ToString & "/" & InvalidCnt.ToString, True, False, True)
                    End If
                End If
            Catch ex As Exception
                ' Any exception ends the run with False; Finally then disposes whichever
                ' transaction or lock is still open.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                RetBool = False
            Finally
                If Not AcTrans Is Nothing Then
                    AcTrans.Dispose()
                    AcTrans = Nothing
                End If

                If Not AcDocLock Is Nothing Then
                    AcDocLock.Dispose()
                End If
            End Try

        End If

        Return RetBool
    End Function

    ''' <summary>
    ''' Computes the start point for one block reference into RetPnt and returns True. It returns
    ''' False and leaves RetPnt untouched when the id is invalid or erased, is not a block
    ''' reference, or lacks the configured attribute.
    ''' </summary>
    Private Function getInsPnt(ByRef TrAct As Transaction, ByRef BlRefID As ObjectId, ByRef RetPnt As Point3d) As Boolean
        Dim retBool As Boolean = False

        If BlRefID.IsValid AndAlso Not BlRefID.IsErased Then
            Dim BlockRef As BlockReference = TryCast(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
            If Not (BlockRef Is Nothing) Then

                Dim Rot As Double = BlockRef.Rotation
                Dim BasePnt As Point3d = New Point3d()
                ' With an attribute tag set, the attribute's text position becomes the base.
                ' Blocks without that attribute are skipped rather than falling back to their
                ' insertion point.
                If Not String.IsNullOrEmpty(pBlockInsFromAtt) Then
                    ' Block-insertion centers at the beiginning of the text defined by a ATT in the block 
                    Dim BRAtt As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlockRef.AttributeCollection, pBlockInsFromAtt, OpenMode.ForRead)
                    If Not (BRAtt Is Nothing) Then
                        BasePnt = TORTERIOAcTools.getTextPositionPoint(BRAtt)
                        retBool = True
                    End If
                Else
                    ' insertion point of block = point for boundary
                    BasePnt = New Point3d(BlockRef.Position.X, BlockRef.Position.Y, 0)
                    retBool = True
                End If

                If retBool Then
                    ' Rotates the block-local delta by the block rotation and adds it to the base.
                    ' For example, DeltaX 2, DeltaY 0 and rotation π/2 give cos 0 and sin 1, so
                    ' the point moves 2 units along world Y. Z is forced to 0.
                    RetPnt = New Point3d(BasePnt.X + (pBoundaryBaseDeltaX * Math.Cos(Rot)) - (pBoundaryBaseDeltaY * Math.Sin(Rot)),
                                 BasePnt.Y + (pBoundaryBaseDeltaX * Math.Sin(Rot)) + (pBoundaryBaseDeltaY * Math.Cos(Rot)),
                                 0)
                End If
            End If
        End If

        Return retBool
    End Function

    ''' <summary>
    ''' Traces one boundary around Pnt and returns the id of the new curve. It returns ObjectId.Null
    ''' when no entity was created or when the area filter erased the result.
    ''' </summary>
    Private Function getBoundary(ByRef AcadDoc As Document, Pnt As Point3d, ByRef BorderCurveLayerFilter As String) As ObjectId
        Dim RetID As ObjectId = ObjectId.Null

        ' The view is zoomed to the point first, using the same width as the crossing window built
        ' below.
        zoomCenter(AcadDoc.Editor, Pnt, pZoomWidth)

        ' The command text answers the prompts of the command-line BOUNDARY in order: open the
        ' advanced options, choose the boundary set, then create a new set from the selection
        ' expression that follows.
        Dim boundaryCommand As String = "_-BOUNDARY" & vbCr & "_ADVANCED" & vbCr & "_BOUNDARY" & vbCr & "_NEW" & vbCr

        ' The crossing-window corners lie half the zoom width around the point; for example, Pnt
        ' (100,50) with width 20 gives (90,40) and (110,60). Commas are replaced with dots so that
        ' a comma-decimal culture still yields LISP-readable numbers such as 12.5.
        Dim ZoWi2 As Double = Pnt.X - pZoomWidth / 2
        Dim ZoWi2C As String = ZoWi2.ToString.Replace(",", ".")
        Dim ZoHi2 As Double = Pnt.Y - pZoomWidth / 2
        Dim ZoHi2C As String = ZoHi2.ToString.Replace(",", ".")
        Dim ZoWi3 As Double = Pnt.X + pZoomWidth / 2
        Dim ZoWi3C As String = ZoWi3.ToString.Replace(",", ".")
        Dim ZoHi3 As Double = Pnt.Y + pZoomWidth / 2
        Dim ZoHi3C As String = ZoHi3.ToString.Replace(",", ".")

        ' ssget with "_C" selects objects crossing the window, limited by a DXF group 8 (layer)
        ' filter. Backslashes and quotes in the filter are escaped so the filter stays a single
        ' valid LISP string.
        Dim selComm As String = "(ssget " & Chr(34) & "_C" & Chr(34) & " '(" & ZoWi2C & " " & ZoHi2C & ") " &
                                "'(" & ZoWi3C & " " & ZoHi3C & ") " &
                                "(list '(8 . " & Chr(34) & BorderCurveLayerFilter.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)) & Chr(34) & "))" &
                                ")"
        boundaryCommand &= selComm & vbCr & vbCr

        ' Island detection is turned off. The remaining answers leave the option prompts and pass
        ' the pick point as 'x,y', followed by an empty answer that ends point picking.
        boundaryCommand &= "_ISLAND" & vbCr & "_NO" & vbCr
        boundaryCommand &= "+X" & vbCr
        boundaryCommand &= vbCr & Pnt.X.ToString.Replace(",", ".") _
                            & "," & Pnt.Y.ToString.Replace(",", ".") & vbCr & vbCr

        ' Creation is detected by comparing the last database entity before and after sending the
        ' command; an unchanged id means BOUNDARY made nothing, and Null is returned.
        Dim LastEntBefore As ObjectId = Utils.EntLast
        TORTERIOAcConn.AcSendCommand(boundaryCommand)

        Dim LastEntAfter As ObjectId = Utils.EntLast
        If Not LastEntAfter = LastEntBefore Then
            ' The area check runs only when at least one limit is above zero; otherwise the new
            ' entity is returned directly.
            If pDestAreaFilterMIN > 0.0 OrElse pDestAreaFilterMAX > 0.0 Then
                ' delete curve
                Dim AcDocLock As DocumentLock = Nothing
                Dim AcTrans As Transaction = Nothing
                Try
                    AcTrans = AcadDoc.Database.TransactionManager.StartTransaction
                    Dim BndCrv As Curve = CType(AcTrans.GetObject(LastEntAfter, OpenMode.ForRead), Curve)
                    If Not BndCrv Is Nothing Then
                        Dim BndCrvArea As Double = BndCrv.Area

                        Dim BndCrvOkay As Boolean = True
                        If BndCrvOkay Then
                            ' A limit of zero or below lets any area pass. For example, with MIN
                            ' 10 and MAX -1, an area of 5 fails and the curve is erased, while an
                            ' area of 15 is accepted.
                            If pDestAreaFilterMIN <= 0.0 OrElse BndCrvArea >= pDestAreaFilterMIN Then
                                BndCrvOkay = True
                            Else
                                BndCrvOkay = False
                            End If
                        End If
                        If BndCrvOkay Then
                            If pDestAreaFilterMAX <= 0.0 OrElse BndCrvArea <= pDestAreaFilterMAX Then
                                BndCrvOkay = True
                            Else
                                BndCrvOkay = False
                            End If
                        End If

                        ' Rejected curves are upgraded to write and erased under a document lock.
                        ' The commit happens only on this path, and Finally disposes the
                        ' transaction either way.
                        If Not BndCrvOkay Then
                            AcDocLock = AcadDoc.LockDocument
                            BndCrv.UpgradeOpen()
                            BndCrv.Erase()
                            AcTrans.Commit()
                        Else
                            RetID = LastEntAfter
                        End If

                    End If


                Catch ex As Exception
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Flächenfilter der Umgrenzung.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error filtering the boundary by area.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                Finally
                    If Not AcTrans Is Nothing Then
                        AcTrans.Dispose()
                        AcTrans = Nothing
                    End If

                    If Not AcDocLock Is Nothing Then
                        AcDocLock.Dispose()
                        AcDocLock = Nothing
                    End If

                End Try

            Else
                RetID = LastEntAfter
            End If
        End If

        Return RetID
    End Function

    ''' <summary>
    ''' Sets a square view, Width by Width, centred on the point's X and Y, so the traced area
    ''' matches the crossing window built in getBoundary.
    ''' </summary>
    Private Sub zoomCenter(ByRef AcadDocED As Editor, Pnt As Point3d, Width As Double)
        Dim CenterPoint As Point2d = New Point2d(Pnt.X, Pnt.Y)

        Dim View As ViewTableRecord = New ViewTableRecord()

        View.CenterPoint = CenterPoint
        View.Height = Width
        View.Width = Width

        AcadDocED.SetCurrentView(View)
    End Sub

#End Region 'Tools

#Region "Public Properties"

    ''' <summary>
    ''' Empty input resets the filter to '*'; other input is trimmed and kept with its ';'
    ''' separators, which executeFunction converts later.
    ''' </summary>
    <Browsable(True),
        DisplayName("Border Layernames"),
        Description("Layer to filter border elements (wildchar allowed, multiple layers seperated by ';'). " & vbNewLine &
                    "Layername für Grenzen wählen (Wildchar zulässig, Mehrfachnamen per ';' getrennt)."),
        Category("Function-Details")>
    Public Property BorderLayerFilter() As String
        Get
            Return pBorderLayerFilter
        End Get
        Set(ByVal value As String)
            ' Check and set value
            If String.IsNullOrEmpty(value) Then
                pBorderLayerFilter = "*"
            Else
                pBorderLayerFilter = value.Trim
            End If
        End Set
    End Property

    <Browsable(True),
        DisplayName("Block Blocknames"),
        Description("Blocknames to filter block-insertions (wildchar allowed, multiple block-names seperated by ';'). " & vbNewLine &
                    "Blocknamen für Blockeinfügungen wählen (Wildchar zulässig, Mehrfachnamen per ';' getrennt)."),
        Category("Function-Details")>
    Public Property BlockNameFilter() As String
        Get
            Return pBlockNameFilter
        End Get
        Set(ByVal value As String)
            ' Check and set value
            If String.IsNullOrEmpty(value) Then
                pBlockNameFilter = "*"
            Else
                pBlockNameFilter = value.Trim
            End If
        End Set
    End Property

    <Browsable(True),
        DisplayName("Block Layernames"),
        Description("Layer to filter block-insertions (wildchar allowed, multiple layers seperated by ';'). " & vbNewLine &
                    "Layername für Blockeinfügungen wählen (Wildchar zulässig, Mehrfachnamen per ';' getrennt)."),
        Category("Function-Details")>
    Public Property BlockLayerFilter() As String
        Get
            Return pBlockLayerFilter
        End Get
        Set(ByVal value As String)
            ' Check and set value
            If String.IsNullOrEmpty(value) Then
                pBlockLayerFilter = "*"
            Else
                pBlockLayerFilter = value.Trim
            End If
        End Set
    End Property


    ''' <summary>
    ''' Stored trimmed; an empty string switches getInsPnt back to using the block insertion point.
    ''' </summary>
    <Browsable(True),
       DisplayName("Block Insertion from ATT"),
       Description("Name of attribute in block to take as BOUNDARY base-point. " & vbNewLine &
                   "Name des Attributs, dessen Position als Basis für UMGRENZUNG verwendet werden soll."),
       Category("Function-Details")>
    Public Property BlockInsFromAtt As String
        Get
            Return pBlockInsFromAtt
        End Get
        Set(ByVal value As String)
            pBlockInsFromAtt = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other inputs, the deltas are not checked and may be negative or zero.
    ''' </summary>
    <Browsable(True),
       DisplayName("Insertion Delta X"),
       Description("The point to start the BOUNDARY command will be shifted this value into direct X (block-X). " & vbNewLine &
                   "Der Punkt, um den herum UMGRENZUNG gestartet wird, wird um diesen X-Wert verschoben (Block-X)."),
       Category("Function-Details")>
    Public Property BoundaryBaseDeltaX As Double
        Get
            Return pBoundaryBaseDeltaX
        End Get
        Set(ByVal value As Double)
            pBoundaryBaseDeltaX = value
        End Set
    End Property


    <Browsable(True),
       DisplayName("Insertion Delta Y"),
       Description("The point to start the BOUNDARY command will be shifted this value into direct Y (block-Y). " & vbNewLine &
                   "Der Punkt, um den herum UMGRENZUNG gestartet wird, wird um diesen Y-Wert verschoben (Block-Y)."),
       Category("Function-Details")>
    Public Property BoundaryBaseDeltaY As Double
        Get
            Return pBoundaryBaseDeltaY
        End Get
        Set(ByVal value As Double)
            pBoundaryBaseDeltaY = value
        End Set
    End Property

    ''' <summary>
    ''' Values of zero or below are refused with a message box, and the previous width is kept.
    ''' </summary>
    <Browsable(True),
       DisplayName("Zoom Width"),
       Description("Zoom window width to be done before boundary-tracing." & vbNewLine &
                   "Zoom Fenster-Breite, bevor Grenze evaluiert wird."),
       Category("Function-Details")>
    Public Property ZoomWidth As Double
        Get
            Return pZoomWidth
        End Get
        Set(ByVal value As Double)
            If value <= 0.0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Zoom Width muss > 0.0 sein.")
                Else
                    MsgBox("Zoom Width has to be > 0.0")
                End If
            Else
                pZoomWidth = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Names containing disallowed characters are refused with a message, and the old name is kept.
    ''' An empty value clears the name so that the current layer is used.
    ''' </summary>
    <Browsable(True),
        DisplayName("Dest Layername"),
        Description("Layer to be used for the new boundary item (if empty the current layer will be used). " & vbNewLine &
                    "Layer auf welchem die Umgrenzung zu erstellen ist (wenn leer, dann wird der aktuelle Layer verwendet)."),
        Category("Function-Details")>
    Public Property DestBlkLayer() As String
        Get
            Return pDestLayerName
        End Get
        Set(ByVal value As String)
            ' Check and set value
            If String.IsNullOrEmpty(value) Then
                pDestLayerName = "" 'blanks allowed otherwise AutoCAD converts it to "0"
            ElseIf value.Trim.IndexOfAny(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES) >= 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Layername 'Dest Layername' enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                Else
                    MsgBox("Layername 'Dest Layername' contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').")
                End If
            Else
                pDestLayerName = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; getBoundary treats any value of zero or below, not only -1, as disabled.
    ''' </summary>
    <Browsable(True),
        DisplayName("Filter Area-MIN"),
        Description("If a resulting curve has less than this value it will not be used (a value of -1 means this filter is not evaluated)" & vbNewLine &
                    "Wenn eine Fläche kleiner als dieser Wert ermittelt wurde, wird diese nicht verwendet (Wert -1 bedeutet kein Filter)."),
         Category("Function-Details")>
    Public Property DestAreaFilterMIN() As Double
        Get
            Return pDestAreaFilterMIN
        End Get
        Set(ByVal value As Double)
            pDestAreaFilterMIN = value
        End Set
    End Property

    <Browsable(True),
        DisplayName("Filter Area-MAX"),
       Description("If a resulting curve is larger than this value it will not be used (a value of -1 means this filter is not evaluated)" & vbNewLine &
                    "Wenn eine Fläche größer als dieser Wert ermittelt wurde, wird diese nicht verwendet (Wert -1 bedeutet kein Filter)."),
           Category("Function-Details")>
    Public Property DestAreaFilterMAX() As Double
        Get
            Return pDestAreaFilterMAX
        End Get
        Set(ByVal value As Double)
            pDestAreaFilterMAX = value
        End Set
    End Property

#End Region
End Class
