Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>Block names, block selections by name and the user's picks.</summary>
    Partial Public Class TORTERIOAcTools

        ''' <summary>The reference's block name; with Effective, a dynamic reference's own block rather
        ''' than its anonymous copy.</summary>
        Public Shared Function getBlockName(ByVal tr As Transaction, ByVal BlkRef As BlockReference, ByVal Effective As Boolean) As String
            If Effective Then Return CType(tr.GetObject(BlkRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            Return BlkRef.Name
        End Function

        ''' <summary>
        ''' The block references in the layouts (in model space only with ModelSpaceOnly) whose effective
        ''' block name and layer match the AutoCAD wildcard lists BlockNames and LayerNames ('*', '?', '#',
        ''' entries separated by ',' or ';'), case-insensitive. With ManualSelection, of the objects the
        ''' user selects (prompted with SelectMessage), in the order picked.
        ''' </summary>
        Public Shared Function getSelectionSet_ByDynamicBlockNames(ByVal ed As Editor, ByVal tr As Transaction, ByVal BlockNames As String, ByVal LayerNames As String, Optional ByVal ModelSpaceOnly As Boolean = False, Optional ByVal ManualSelection As Boolean = False, Optional ByVal SelectMessage As String = "") As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim ss As SelectionSet = SelectFiltered(ed, ModelSpaceOnly, ManualSelection, SelectMessage, New TypedValue(0, "INSERT"))
            If ss Is Nothing Then Return ids
            For Each id As ObjectId In ss.GetObjectIds
                Dim ref As BlockReference = tr.GetObject(id, OpenMode.ForRead)
                If matchesList(getBlockName(tr, ref, True), BlockNames) AndAlso matchesList(ref.Layer, LayerNames) Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>True when Name matches one entry of the wildcard list (AutoCAD's '*', '?', '#' are
        ''' the same in Like).</summary>
        Private Shared Function matchesList(ByVal Name As String, ByVal List As String) As Boolean
            Return TORTERIO.CBox.CBoxToolsCAD.isStringPartOfList(Name, List.Split(","c, ";"c))
        End Function

        ''' <summary>Asks the user to pick one object of the class RxClassName (e.g. "AcDbBlockReference";
        ''' with ExactMatch no derived class); the pick opened in Mode, or Nothing on Enter or cancel.</summary>
        Public Shared Function selectSingle_byGeomName(ByVal tr As Transaction, ByVal doc As Document, ByVal Prompt As String, ByVal RxClassName As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead, Optional ByVal ExactMatch As Boolean = False) As DBObject
            Return selectSingle_byGeomName(tr, doc, Prompt, {RxClassName}, Mode, ExactMatch)
        End Function
        ''' <summary>The same, for an object of one of the classes RxClassNames.</summary>
        Public Shared Function selectSingle_byGeomName(ByVal tr As Transaction, ByVal doc As Document, ByVal Prompt As String, ByVal RxClassNames As String(), Optional ByVal Mode As OpenMode = OpenMode.ForRead, Optional ByVal ExactMatch As Boolean = False) As DBObject
            Dim opts As New PromptEntityOptions(Prompt)
            opts.SetRejectMessage("Not a " & String.Join(", ", RxClassNames) & ".")
            For Each RxClassName In RxClassNames
                opts.AddAllowedClass(GetType(Entity).Assembly.GetTypes().First(Function(t) GetType(Entity).IsAssignableFrom(t) AndAlso RXClass.GetClass(t).Name = RxClassName), ExactMatch)
            Next
            Dim res As PromptEntityResult = doc.Editor.GetEntity(opts)
            If res.Status <> PromptStatus.OK Then Return Nothing
            Return tr.GetObject(res.ObjectId, Mode)
        End Function

        ''' <summary>Asks the user to pick a block reference whose name matches BlockNames (wildcard list);
        ''' a pick of another block is refused and asked again. The reference's id, or Null on Enter or
        ''' cancel.</summary>
        Public Shared Function selectSingle_byBlockNames(ByVal tr As Transaction, ByVal doc As Document, ByVal BlockNames As String, ByVal Prompt As String) As ObjectId
            Do
                Dim ref As BlockReference = selectSingle_byGeomName(tr, doc, Prompt, "AcDbBlockReference")
                If ref Is Nothing Then Return ObjectId.Null
                If matchesList(getBlockName(tr, ref, True), BlockNames) Then Return ref.ObjectId
                doc.Editor.WriteMessage("Block '" & ref.Name & "' is not one of '" & BlockNames & "'." & vbLf)
            Loop
        End Function

        ''' <summary>Asks the user for a point; True and the point in world coordinates when one is given.</summary>
        Public Shared Function getPoint(ByVal ed As Editor, ByVal Prompt As String, ByRef Pt As Point3d) As Boolean
            Dim res As PromptPointResult = ed.GetPoint(New PromptPointOptions(Prompt))
            If res.Status = PromptStatus.OK Then Pt = res.Value.TransformBy(ed.CurrentUserCoordinateSystem)
            Return res.Status = PromptStatus.OK
        End Function

        ''' <summary>Asks the user for a point; Ok tells whether one was given, Pt is it in the current UCS.
        ''' InitGetFlags (acedInitGet's bits) and AllowNone change nothing here.</summary>
        Public Shared Sub getPoint(ByVal ed As Editor, ByVal Prompt As String, ByRef Pt As Point3d, ByRef Ok As Boolean, ByVal InitGetFlags As Integer, ByVal AllowNone As Boolean)
            Dim res As PromptPointResult = ed.GetPoint(New PromptPointOptions(Prompt))
            Ok = res.Status = PromptStatus.OK
            If Ok Then Pt = res.Value
        End Sub

        ''' <summary>Asks the user to pick a curve (line, arc, circle, polyline, ...); it opened in Mode, or
        ''' Nothing on Enter or cancel.</summary>
        Public Shared Function selectSingleCurve(ByVal tr As Transaction, ByVal doc As Document, ByVal Prompt As String, Optional ByVal Mode As OpenMode = OpenMode.ForRead, Optional ByVal ExactMatch As Boolean = False) As Curve
            Return selectSingle_byGeomName(tr, doc, Prompt, "AcDbCurve", Mode, ExactMatch)
        End Function

        ''' <summary>The same, with a rubber band from BasePt (world coordinates).</summary>
        Public Shared Function getPoint(ByVal ed As Editor, ByVal Prompt As String, ByRef Pt As Point3d, ByVal BasePt As Point3d) As Boolean
            Dim res As PromptPointResult = ed.GetPoint(New PromptPointOptions(Prompt) With {.UseBasePoint = True, .BasePoint = BasePt.TransformBy(ed.CurrentUserCoordinateSystem.Inverse)})
            If res.Status = PromptStatus.OK Then Pt = res.Value.TransformBy(ed.CurrentUserCoordinateSystem)
            Return res.Status = PromptStatus.OK
        End Function

    End Class

End Namespace
