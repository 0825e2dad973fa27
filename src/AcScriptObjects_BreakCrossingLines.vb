#Region "Imports"

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn
Imports CBoxToolsCAD.CBoxConstants

#End Region

''' <summary>
''' class to describe the macro for CBox (BREAK_CROSSING_LINES)
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class AcScriptObjects_BreakCrossingLines
    Inherits CBoxBase

    ''' <summary>
    ''' Priority table shared by all instances. initList rebuilds it on every run, and isLayerValid
    ''' and getIndex fail with a null list until initList has run once.
    ''' </summary>
    Private Class BreakHierarchieItem
        ''' <summary>
        ''' Keyed by pID, so Values come back in priority order: 1 is the topmost layer and
        ''' direction, which is never broken by lower entries.
        ''' </summary>
        Private Shared pBreakHierarchieList As SortedList(Of Integer, BreakHierarchieItem) = Nothing

        Private pID As Integer
        Private pLayerU As String
        Private pLayerContainsWildChar As Boolean = False
        Private pVertical As Boolean
        '
        Public Shared Function initList(ByVal ConfigStr As String) As Boolean
            '
            pBreakHierarchieList = New SortedList(Of Integer, BreakHierarchieItem)()
            '
            Dim nextKey As Integer = 1
            Dim tokIdx As Integer, cutConfig As String
            cutConfig = ConfigStr.Trim()

            ' Trailing semicolons are stripped so that "A;H;" does not leave an empty last token
            ' that would be reported as a bad entry.
            While (cutConfig.EndsWith(";"))
                cutConfig = Left(cutConfig, cutConfig.Length - 1)
            End While

            ' Commas count as semicolons, and everything is upper-cased, so "a,h" and "A;H" parse
            ' alike and "h"/"v" are accepted.
            Dim cfg() As String = cutConfig.ToUpper().Replace(",", ";").Split(";"c)
            ' Tokens are read in fixed pairs of layer and direction. One missing token shifts
            ' every later pair: "A;B;H" gives the pairs (A,B) and (H,""), and both are rejected.
            For tokIdx = LBound(cfg) To UBound(cfg) Step 2
                '
                Dim Item As New BreakHierarchieItem
                Item.pID = nextKey
                Item.pLayerU = cfg(tokIdx).Trim().ToUpper()
                ' Only "*" or "?" switches a layer to Like matching. Once it does, "#" and "[...]"
                ' in the name also act as pattern characters.
                If (Item.pLayerU.Contains("*") OrElse Item.pLayerU.Contains("?")) Then Item.pLayerContainsWildChar = True
                Dim horOrVert As String = If(tokIdx + 1 <= UBound(cfg), cfg(tokIdx + 1).Trim(), "")
                '
                Select Case horOrVert
                    Case "H"
                        Item.pVertical = False
                        ' nextKey only advances for accepted entries, so keys stay 1..n with no gaps
                        ' and Add never meets a duplicate key.
                        pBreakHierarchieList.Add(nextKey, Item)
                        nextKey += 1
                    Case "V"
                        Item.pVertical = True
                        pBreakHierarchieList.Add(nextKey, Item)
                        nextKey += 1
                    ' A bad pair is reported and skipped, and parsing goes on with the next pair.
                    Case Else
                        'ein ERROR
                        TORTERIOMessaging.MessageAdd2("Error in list of Break-LayerHierarchy (near '" & cfg(tokIdx) & "') / Fehler in Liste der Bruch-Layer-Hierarchie.", Nothing, TORTERIOMessaging.MsgTypes.Any, False, Nothing)
                End Select
                '
            Next
            '
            If (pBreakHierarchieList Is Nothing) Then Return False
            ' At least two accepted entries are needed, since one entry cannot rank one crossing
            ' line over another.
            If (pBreakHierarchieList.Count < 2) Then Return False
            Return True
        End Function 'initList

        ''' <summary>
        ''' Matches the layer only and ignores direction. It pre-filters candidates, so a curve can
        ''' pass here and still get -1 from getIndex.
        ''' </summary>
        Public Shared Function isLayerValid(ByVal EntLayer As String) As Boolean
            Dim RET As Boolean = False
            Dim checkStr As String = EntLayer.Trim().ToUpper()
            For Each cbHier As BreakHierarchieItem In pBreakHierarchieList.Values
                If (cbHier.pLayerContainsWildChar) Then
                    RET = (checkStr Like cbHier.pLayerU)
                Else
                    RET = (checkStr = cbHier.pLayerU)
                End If
                If (RET = True) Then
                    Exit For
                End If
            Next cbHier
            Return RET
        End Function 'isLayerValid

        ''' <summary>
        ''' Returns the pID of the first entry matching both layer and direction, or -1. When a
        ''' layer is listed twice with the same direction, the earlier entry wins.
        ''' </summary>
        Public Shared Function getIndex(ByVal EntLayer As String, ByVal Vertical As Boolean) As Integer
            Dim RET As Integer = -1
            Dim checkStr As String = EntLayer.Trim().ToUpper()
            For Each cbHier As BreakHierarchieItem In pBreakHierarchieList.Values
                Dim checkBool As Boolean = False
                If (cbHier.pLayerContainsWildChar) Then
                    checkBool = (checkStr Like cbHier.pLayerU)
                Else
                    checkBool = (checkStr = cbHier.pLayerU)
                End If
                If (checkBool = True) Then
                    If (cbHier.pVertical = Vertical) Then
                        RET = cbHier.pID
                    End If
                End If
                If (RET > -1) Then Exit For
            Next cbHier
            Return RET
        End Function 'getIndex

    End Class 'BreakHierarchieItem

    Private pBreakLayerHierarchy As String = ""   'special list, that describes the sorting from top/unbroken to bottom/broken
    'The list is structured like "LAYERA;H;LAYERA;V;LAYERB;H;LAYERB;V", which means the topmost object are the ones from Layer "LAYERA" and H...for "horizontal"
    '                            then next objects on Layer "LAYERA" and V..for "vertical"
    '                            as the first hierarchie below (and broken when crossing with the previous object).
    Private pBreakDistance As Double = 0.0   'distance to use for breaking line(s)
    Private pSelectByWindow As Boolean = False   'if true, use a window selection to handle just a defined set of objects; false ~ all objects in modelspace

    ''' <summary>
    ''' A failed resource load leaves the icon Nothing instead of aborting construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        '
        If (pUserDef_FunctionTreeIconImageSmall Is Nothing) Then
            Try
                pUserDef_FunctionTreeIconImageSmall = My.Resources.BreakLineCrossing_16x16
            Catch ex As Exception
            End Try
        End If
        If (pUserDef_FunctionTreeIconImageLarge Is Nothing) Then
            Try
                pUserDef_FunctionTreeIconImageLarge = My.Resources.BreakLineCrossing_32x32
            Catch ex As Exception
            End Try
        End If
    End Sub 'New

    Private pUserDef_FunctionTreeIconImageSmall As System.Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As System.Drawing.Image = Nothing
    '
    ''' <summary>
    ''' define image for function/node in tree (small image)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True)> _
    <XmlIgnore()> _
    <DisplayName(vbTab & vbTab & "Function Tree-IconImage small")> _
    <Description("Icon for function/node in tree")> _
    <Category("Global")> _
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Overrides Property UserDef_FunctionTreeIconImageSmall() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(ByVal value As System.Drawing.Image)
            ' Keeps the local field and the base property in step.
            Dim tmpImg As System.Drawing.Image = pUserDef_FunctionTreeIconImageSmall
            pUserDef_FunctionTreeIconImageSmall = value
            MyBase.UserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property 'IconImage
    '
    ''' <summary>
    ''' define image for function/node in tree (large image)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True)> _
    <XmlIgnore()> _
    <DisplayName(vbTab & vbTab & "Function Tree-IconImage large")> _
    <Description("Icon for function/node in tree (preview in popup)")> _
    <Category("Global")> _
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.ImageEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Overrides Property UserDef_FunctionTreeIconImageLarge() As System.Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(ByVal value As System.Drawing.Image)
            Dim tmpImg As System.Drawing.Image = pUserDef_FunctionTreeIconImageLarge
            pUserDef_FunctionTreeIconImageLarge = value
            MyBase.UserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property 'IconImage

    ''' <summary>
    ''' get the name part of the macro (the substitute for the LISP-program)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            Return "LineBreak Hor./Vert. (DALVOVO)"
        End Get
    End Property 'AcScriptItemName

    ''' <summary>
    ''' get the description part of the macro (the substitute for the LISP-program)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            Return AcScriptItemGroupName & ": " & vbCrLf & "Break Lines/Polylines (2D) in order of Layer and vertical or horizontal drawing direction (DALVOVO)"
        End Get
    End Property 'AcScriptItemDescription

    ''' <summary>
    ''' get the group-name of the macro/function that should be used on Menu/Tab
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxGroupName_USERSPECDALVOVO(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property 'AcScriptItemGroupName

    ''' <summary>
    ''' get the fact, if the macro should be shown (on Menu/Tab) and therefore selectable by user
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property 'AcScriptItemEnabled

    ''' <summary>
    ''' get the name part of the macro (the substitute for the LISP-program) that should be used on Menu/Tab
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            Return "LineBreak Hor./Vert. (DALVOVO)"
        End Get
    End Property 'AcScriptItemName_DISPLAY

    ''' <summary>
    ''' get the list of companies the module is limited to
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "DALVOVO,TORTERIO_*"
        End Get
    End Property 'ModuleLimitedToCompanies

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RET As Boolean = False
        Try
            '
            RET = True
        Catch ex As Exception

        End Try
        Return RET
    End Function 'initAssembly

    ''' <summary>
    ''' execute the macro
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim RET As Boolean = False

        ' BreakDistance is the total gap cut out of a line, so zero or negative cannot produce a
        ' break.
        If (Me.BreakDistance <= 0.0) Then
            TORTERIOMessaging.MessageAdd2("Break-Distance is not > 0.0 / Bruch-Abstand ist nicht > 0.0, function cancelled.", Nothing, TORTERIOMessaging.MsgTypes.Any, False, Nothing)
            Return False
        End If

        ' Tolerance for skipping crossings near line ends, e.g. BreakDistance 2.0 gives 0.002. The
        ' gap itself still uses the full BreakDistance.
        Dim PicWidth As Double = Me.BreakDistance / 1000.0

        ' Must run before the selection below, because isLayerValid reads the shared list built
        ' here.
        If (AcScriptObjects_BreakCrossingLines.BreakHierarchieItem.initList(Me.BreakLayerHierarchy) = False) Then
            TORTERIOMessaging.MessageAdd2("At least 2 Break-LayerHierarchy items needed to run this function / Es müssen zumindest 2 Bruch-Layer angegeben sein.", Nothing, TORTERIOMessaging.MsgTypes.Any, False, Nothing)
            Return False
        End If

        Dim acDocLock As DocumentLock = Nothing
        Dim acTrans As Transaction = Nothing
        Try
            acDocLock = AcadDoc.LockDocument()
            acTrans = AcadDoc.Database.TransactionManager.StartTransaction()
            '
            Dim ColObjects As New DBObjectCollection()
            '
            Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(AcadDoc.Database.CurrentSpaceId, OpenMode.ForRead)

            ' With False, every entity in CurrentSpaceId is scanned, which is not necessarily
            ' model space.
            If (pSelectByWindow = True) Then
                'use SelectionSet
                Dim SelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "*LINE*", "*", True, True, "Select object for function 'BreakLines'")
                If (SelSet IsNot Nothing) Then
                    If (SelSet.GetObjectIds.Length > 0) Then
                        'Das erstellt ein Array aller gefilterten ObjectIDs, zwischen denen man gleich iterieren wird.
                        For Each objId As ObjectId In SelSet.GetObjectIds()
                            If objId.IsValid AndAlso Not objId.IsErased Then
                                Dim CrvObj As Curve = TryCast(acTrans.GetObject(objId, OpenMode.ForRead), Curve)
                                If (CrvObj IsNot Nothing) Then
                                    If (AcScriptObjects_BreakCrossingLines.BreakHierarchieItem.isLayerValid(CrvObj.Layer) = True) Then
                                        ColObjects.Add(CrvObj)
                                    End If
                                End If
                            End If
                        Next objId
                    End If
                End If
            Else
                'do for the modelspace
                Using acBlkTblRecEnumerator As BlockTableRecordEnumerator = acBlkTblRec.GetEnumerator
                    Do While acBlkTblRecEnumerator.MoveNext() = True
                        Dim objId As ObjectId = acBlkTblRecEnumerator.Current
                        ' DXF names such as SPLINE and XLINE also match "*LINE*". Only objects
                        ' that cast to Curve are kept.
                        If (objId.IsValid AndAlso Not objId.IsErased AndAlso objId.ObjectClass.DxfName.ToUpper() Like "*LINE*") Then
                            Dim CrvObj As Curve = TryCast(acTrans.GetObject(objId, OpenMode.ForRead), Curve)
                            If (CrvObj IsNot Nothing) Then
                                If (AcScriptObjects_BreakCrossingLines.BreakHierarchieItem.isLayerValid(CrvObj.Layer) = True) Then
                                    ColObjects.Add(CrvObj)
                                End If
                            End If
                        End If
                    Loop
                End Using
            End If
            '
            Dim isInner As Boolean = False
            ' Each pass either breaks one curve or drops one curve from the work list. The loop
            ' ends once a single curve is left.
            Do While (ColObjects.Count > 1)
                Dim isBroken As Boolean = False
                Debug.Print(ColObjects.Count.ToString())
                ' Pieces are appended at the end, so the next pass tests them first.
                For i = ColObjects.Count - 1 To 0 Step -1
                    Dim Obj As Curve = CType(ColObjects(i), Curve)
                    Dim Point2d_Start As Point2d = Obj.StartPoint.Convert2d(New Plane())
                    Dim Point2d_End As Point2d = Obj.EndPoint.Convert2d(New Plane())
                    Dim endIsReached As Boolean = False
                    For j = ColObjects.Count - 1 To 0 Step -1
                        Dim ObjInner As Curve = CType(ColObjects(j), Curve)
                        ' Parses as (A = B) = False, so a curve is never compared with itself.
                        If (Obj.Handle.Value = ObjInner.Handle.Value = False) Then
                            Dim Point2d_Start_inner As Point2d = ObjInner.StartPoint.Convert2d(New Plane())
                            Dim Point2d_End_inner As Point2d = ObjInner.EndPoint.Convert2d(New Plane())
                            Dim IPts As Point3dCollection = Nothing
                            ' OnBothOperands only returns points lying on both curves as drawn,
                            ' not on their extensions.
                            Dim Intersect As Intersect = Autodesk.AutoCAD.DatabaseServices.Intersect.OnBothOperands
                            IPts = TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(Obj, ObjInner, Intersect)
                            If (IPts IsNot Nothing AndAlso IPts.Count > 0) Then
                                For Each IPt As Point3d In IPts
                                    ' Distances are taken in the XY plane. A crossing within
                                    ' PicWidth of any of the four endpoints is skipped, so
                                    ' touching ends and T-joints stay whole.
                                    Dim CheckPt2d As Point2d = IPt.Convert2d(New Plane())
                                    '
                                    If (CheckPt2d.GetDistanceTo(Point2d_Start) < PicWidth) Then
                                        'PT1(_Start) of Obj is "too near" to object ObjInner, so ignore it (even if maybe it is crossing it)
                                    Else
                                        If (CheckPt2d.GetDistanceTo(Point2d_End) < PicWidth) Then
                                            'PT2(_End) of Obj is "too near" to object ObjInner, so ignore it (even if maybe it is crossing it)
                                        Else
                                            If (CheckPt2d.GetDistanceTo(Point2d_Start_inner) < PicWidth) Then
                                                'Pt1(_Start) of ObjInner is "too near" to object Obj, so ignore it (even if maybe it is crossing it)
                                            Else
                                                If (CheckPt2d.GetDistanceTo(Point2d_End_inner) < PicWidth) Then
                                                    'Pt2(_End) of ObjInner is "too near" to object Obj, so ignore it (even if maybe it is crossing it)
                                                Else
                                                    'The object ObjInner is indeed crossing Obj
                                                    Dim LName As String = Obj.Layer.ToUpper()
                                                    Dim LNameInner As String = ObjInner.Layer.ToUpper()
                                                    '
                                                    Dim Ang As Double = Obj.GetFirstDerivative((Obj.GetClosestPointTo(IPt, False))).AngleOnPlane(New Plane())
                                                    ' Direction comes from the tangent at the crossing,
                                                    ' so a polyline is judged by the segment that
                                                    ' crosses, not by its overall run. Angles are in the
                                                    ' XY plane, from 0 to 2π.
                                                    Dim AngInner As Double = ObjInner.GetFirstDerivative((ObjInner.GetClosestPointTo(IPt, False))).AngleOnPlane(New Plane())
                                                    ' Angle/π is doubled and rounded to an integer, and
                                                    ' odd means vertical: 90° gives 1 (vertical), 180°
                                                    ' gives 2 (horizontal), 270° gives 3 (vertical).
                                                    ' Exact diagonals round to even (45° gives 0.5 → 0,
                                                    ' 135° gives 1.5 → 2), so they count as horizontal.
                                                    Dim isVert As Boolean = If((CInt(Math.Round(Ang / Math.PI, 3) * 2) Mod 2) = 0, False, True)
                                                    Dim isVertInner = If((CInt(Math.Round(AngInner / Math.PI, 3) * 2) Mod 2) = 0, False, True)
                                                    '
                                                    Dim idxLay As Integer = BreakHierarchieItem.getIndex(LName, isVert)
                                                    Dim idxLayInner As Integer = BreakHierarchieItem.getIndex(LNameInner, isVertInner)
                                                    ' A crossing is only handled when both curves match
                                                    ' an entry for their own direction; otherwise the
                                                    ' pair is left untouched.
                                                    If (idxLay < 0 OrElse idxLayInner < 0) Then
                                                        'one of the layers is not configured, so cancel
                                                    Else
                                                        ' The lower pID stays whole. On a tie Obj is the one
                                                        ' broken.
                                                        If (idxLay < idxLayInner) Then
                                                            'ObjInner needs to be broken
                                                            Dim ColCurves As DBObjectCollection = breakObjectAtPoint(ObjInner, IPt, Me.BreakDistance)
                                                            ' Pieces are computed from the read-only curve. The
                                                            ' original is opened for write only so it can be
                                                            ' erased below.
                                                            If (ObjInner.IsWriteEnabled = False) Then ObjInner.UpgradeOpen()
                                                            Dim CrvNNew As Curve
                                                            For Each CrvNNew In ColCurves
                                                                If (acBlkTblRec.IsWriteEnabled = False) Then acBlkTblRec.UpgradeOpen()
                                                                ' The piece has to be in the database before
                                                                ' transferExtensionDictionary, which creates an
                                                                ' extension dictionary on it.
                                                                acBlkTblRec.AppendEntity(CrvNNew)
                                                                acTrans.AddNewlyCreatedDBObject(CrvNNew, True)
                                                                isBroken = True
                                                                ' Pieces rejoin the work list, so their other
                                                                ' crossings are handled in later passes.
                                                                ColObjects.Add(CrvNNew)
                                                                If (ObjInner.ExtensionDictionary.IsValid) Then
                                                                    ' Copying has to happen before the Erase below,
                                                                    ' while the source dictionary is still reachable.
                                                                    transferExtensionDictionary(acTrans, ObjInner, CrvNNew)
                                                                End If
                                                            Next CrvNNew
                                                            ' The original is both erased and taken off the work
                                                            ' list, so it is never tested again.
                                                            ObjInner.Erase()
                                                            ColObjects.Remove(ObjInner)
                                                            ' Also when the gap took the whole curve: the scan restarts without it.
                                                            isBroken = True
                                                        Else
                                                            'Obj needs to be broken
                                                            Dim ColCurves As DBObjectCollection = breakObjectAtPoint(Obj, IPt, Me.BreakDistance)
                                                            If (Obj.IsWriteEnabled = False) Then Obj.UpgradeOpen()
                                                            Dim CrvNNew As Curve
                                                            For Each CrvNNew In ColCurves
                                                                If (acBlkTblRec.IsWriteEnabled = False) Then acBlkTblRec.UpgradeOpen()
                                                                acBlkTblRec.AppendEntity(CrvNNew)
                                                                acTrans.AddNewlyCreatedDBObject(CrvNNew, True)
                                                                isBroken = True
                                                                ColObjects.Add(CrvNNew)
                                                                If (Obj.ExtensionDictionary.IsValid) Then
                                                                    transferExtensionDictionary(acTrans, Obj, CrvNNew)
                                                                End If
                                                            Next CrvNNew
                                                            Obj.Erase()
                                                            ColObjects.Remove(Obj)
                                                            isBroken = True
                                                        End If
                                                        isInner = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' After a break the collection has changed under the running
                                    ' indices, so all loops are left and the scan restarts from
                                    ' the end.
                                    If (isBroken = True) Then
                                        Exit For
                                    End If
                                Next IPt
                            End If
                            If (isBroken = True) Then
                                Exit For
                            End If
                        End If
                    Next j
                    If (isBroken = True) Then
                        Exit For
                    End If
                    ' Reached whenever Obj broke nothing. Every crossing with the remaining curves
                    ' has already been tested, so Obj is dropped from the work list.
                    If (endIsReached = False) Then
                        'we did not reach the ENDPOINT (meaning the object was not crossing others)
                        ColObjects.Remove(Obj)
                        Exit For
                    End If
                Next i
            Loop
            ' All breaks go into one transaction. Any exception skips Commit, and disposing the
            ' uncommitted transaction discards every break made so far.
            acTrans.Commit()
            RET = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error occured during 'executeFunction' / Fehler bei der Durchführung von 'executeFunction'", ex, TORTERIOMessaging.MsgTypes.Any, False, Nothing)
            RET = False
        Finally
            ' The transaction is disposed before the document lock it was started under.
            If (acTrans IsNot Nothing) Then
                acTrans.Dispose()
                acTrans = Nothing
            End If
            If (acDocLock IsNot Nothing) Then
                acDocLock.Dispose()
                acDocLock = Nothing
            End If
        End Try
        Return RET
    End Function 'executeFunction

    ''' <summary>
    ''' break the curve of DBObject at a certain point with the given distance, so: cut WidthOfPictures / 2 before and after the certain point on Curve of DBObject 
    ''' </summary>
    ''' <param name="DbCurve"></param>
    ''' <param name="Pnt"></param>
    ''' <param name="Dist"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function breakObjectAtPoint(ByRef DbCurve As Curve, ByVal Pnt As Point3d, ByVal Dist As Double) As DBObjectCollection
        ' Breaks the curve with a gap of Dist centred on the point nearest Pnt and returns the
        ' remaining pieces. These pieces are not yet in the database.
        Dim newCreatedCurves As New DBObjectCollection()

        Dim closePt As Point3d = DbCurve.GetClosestPointTo(Pnt, False)
        Dim dStartOld As Double = DbCurve.GetDistAtPoint(closePt)
        ' Example: crossing at 10.0 along a 30.0 line with Dist 2.0 cuts from 9.0 to 11.0, leaving
        ' 0–9 and 11–30.
        Dim dStartNew As Double = dStartOld - Dist / 2.0
        Dim dEndNew As Double = dStartOld + Dist / 2.0
        ' On a closed curve a gap across the start wraps round it: its start then lies after its end.
        If DbCurve.Closed AndAlso dStartNew < 0.0 Then dStartNew += DbCurve.GetDistanceAtParameter(DbCurve.EndParam)
        If DbCurve.Closed AndAlso dEndNew >= DbCurve.GetDistanceAtParameter(DbCurve.EndParam) Then dEndNew -= DbCurve.GetDistanceAtParameter(DbCurve.EndParam)

        Dim pStartNew As Point3d
        ' At exactly 0.0 the point is computed, but below it yields no head piece, because that
        ' piece would have zero length.
        If (dStartNew >= 0.0) Then
            pStartNew = DbCurve.GetPointAtDist(dStartNew)
        End If
        Dim pEndNew As Point3d
        If (dEndNew < DbCurve.GetDistanceAtParameter(DbCurve.EndParam)) Then
            pEndNew = DbCurve.GetPointAtDist(dEndNew)
        End If
        '
        'define points for breaking the object, first the "start-new" point, (the "end-new" is automatically defined)
        Dim ptCollection As New Point3dCollection()
        ' Both cut points lie inside the curve, so GetSplitCurves returns three pieces.
        If ((dStartNew > 0.0 OrElse DbCurve.Closed) AndAlso (dEndNew < DbCurve.GetDistanceAtParameter(DbCurve.EndParam))) Then
            '
            'New "start-new" and "end-new" points
            ptCollection.Add(pStartNew)
            ptCollection.Add(pEndNew)
            '
            Dim tmpColCrv As DBObjectCollection = DbCurve.GetSplitCurves(ptCollection)
            ' A closed curve gives two pieces: the gap, then the rest running round its start; for a
            ' gap that wraps round the start, the rest first.
            If DbCurve.Closed Then
                newCreatedCurves.Add(tmpColCrv(If(dStartNew > dEndNew, 0, 1)))
                tmpColCrv(If(dStartNew > dEndNew, 1, 0)).Dispose()
            Else
            newCreatedCurves.Add(tmpColCrv(0))
            ' The middle piece is the gap. It is never added to the database, so it is disposed
            ' here.
            tmpColCrv(1).Dispose()
            newCreatedCurves.Add(tmpColCrv(2))
            End If
        ElseIf (dStartNew > 0.0) Then
            '
            'New "start-new" point but no "end-new" point
            ptCollection.Add(pStartNew)
            '
            Dim tmpColCrv As DBObjectCollection = DbCurve.GetSplitCurves(ptCollection)
            newCreatedCurves.Add(tmpColCrv(0))
            tmpColCrv(1).Dispose()
        ElseIf (dEndNew < DbCurve.GetDistanceAtParameter(DbCurve.EndParam)) Then
            '
            'New "end-new" point but no "start-new" point
            ptCollection.Add(pEndNew)
            '
            Dim tmpColCrv As DBObjectCollection = DbCurve.GetSplitCurves(ptCollection)
            ' The gap runs past the start, so only the tail after the cut is kept.
            newCreatedCurves.Add(tmpColCrv(1))
            tmpColCrv(0).Dispose()
        Else
            'nothing to do ?
        End If

        ' Empty when the gap covers the whole curve. The caller still erases the original, so that
        ' curve disappears.
        Return newCreatedCurves
    End Function 'breakObjectAtPoint

    ''' <summary>
    ''' transfer the extension dictionary of the SourceEnt (Entity) to the DestEnt (Entity) -> copy of Dictionary
    '''   used in this macro (AcScriptObjects_BreakCrossingLines) to transfer it after breaking the object into 2 pieces (and removing the original one)
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="SourceEnt">the object to transfer extension dictionary from</param>
    ''' <param name="DestEnt">the object to transfer extension dictionary to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function transferExtensionDictionary(ByRef TrAct As Transaction, ByRef SourceEnt As DBObject, ByRef DestEnt As DBObject) As Boolean
        ' Always returns True; there is no failure result.
        Dim RET As Boolean = True

        If ((SourceEnt Is Nothing) OrElse (DestEnt Is Nothing)) Then Return RET

        Dim db As Database = SourceEnt.Database
        '
        If (SourceEnt.ExtensionDictionary.IsValid) Then
            Dim oldDict As DBDictionary = TrAct.GetObject(SourceEnt.ExtensionDictionary, OpenMode.ForRead)

            Dim cloneIdColl As ObjectIdCollection = New ObjectIdCollection()

            Dim dictEnt As DBDictionaryEntry
            For Each dictEnt In oldDict
                '
                cloneIdColl.Add(dictEnt.Value)
            Next dictEnt

            If (DestEnt.IsWriteEnabled = False) Then DestEnt.UpgradeOpen()
            If (DestEnt.ExtensionDictionary.IsValid = False) Then DestEnt.CreateExtensionDictionary()
            Dim destObjId As ObjectId = DestEnt.ExtensionDictionary

            Dim xlateTable As IdMapping = New IdMapping()
            ' Clones are owned by the destination dictionary. Each piece gets its own copies, so
            ' the pieces share no dictionary objects.
            db.DeepCloneObjects(cloneIdColl, destObjId, xlateTable, False)

            Dim destDict As DBDictionary = CType(TrAct.GetObject(destObjId, OpenMode.ForWrite), DBDictionary)
            Dim mapPair As IdPair
            For Each mapPair In xlateTable
                ' Primary pairs are the entries requested above, not objects pulled in with them.
                ' Only these are renamed to the key they had in the source dictionary.
                If (mapPair.IsPrimary = True) Then
                    Dim newObj As DBObject = TrAct.GetObject(mapPair.Value, OpenMode.ForWrite)
                    'copy name from the original to the new object
                    destDict.SetName(destDict.NameAt(mapPair.Value), oldDict.NameAt(mapPair.Key))
                End If
            Next mapPair
        End If
        '
        Return RET
    End Function 'transferExtensionDictionary

    ''' <summary>
    ''' break lines, if crossing, those at "Hor./Layer" must be broken by those at "Vert./Layer" (see Break-LayerHierarchy)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True)> _
    <DisplayName("Break-LayerHierarchy")> _
    <Description("Special list, that describes the sorting from top/unbroken to bottom/broken." & vbCrLf & _
                 "The list is structured like 'LAYERA;H;LAYERA;V;LAYERB;H;LAYERB;V' which means the topmost object are the ones from Layer 'LAYERA' and H...for 'horizontal', then next objects on Layer 'LAYERA'" & _
                 " and V...for 'vertical' as the first hierarchie below (and broken when crossing with the previous object).")> _
    <Category("Function-Details")> _
    Public Property BreakLayerHierarchy() As String
        Get
            Return Me.pBreakLayerHierarchy
        End Get
        Set(ByVal value As String)
            Me.pBreakLayerHierarchy = value
        End Set
    End Property 'BreakLayerHierarchy

    ''' <summary>
    ''' distance to use for breaking line(s)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True)> _
    <DisplayName("Break-Distance")> _
    <Description("Distance to use for breaking line(s), has to be > 0.0 otherwise the function will not work.")> _
    <Category("Function-Details")> _
    Public Property BreakDistance() As Double
        Get
            Return Me.pBreakDistance
        End Get
        Set(ByVal value As Double)
            Me.pBreakDistance = value
        End Set
    End Property 'BreakDistance

    ''' <summary>
    ''' determines, if "SelectionSet" of objects will be used or just objects at ModelSpace
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Browsable(True)> _
    <DisplayName("Selection by Window")> _
    <Description("Use a window selection to handle just a defined set of objects, if 'false' then all objects in model-space will be used.")> _
    <Category("Function-Details")> _
    Public Property SelectByWindow() As Boolean
        Get
            Return Me.pSelectByWindow
        End Get
        Set(ByVal value As Boolean)
            Me.pSelectByWindow = value
        End Set
    End Property 'SelectByWindow

End Class 'AcScriptObjects_BreakCrossingLines
