Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Global.TORTERIO.TORTERIOAcadConn

    Partial Public Class TORTERIOAcTools

        ''' <summary>
        ''' The entities on the layers matching LayerFilter (AutoCAD wild-cards; several patterns separated
        ''' by ',' or ';'), in model space only or in model space and all layouts, or with ManualSelection of
        ''' those the user selects (prompted with SelectMessage); Nothing when none match.
        ''' </summary>
        Public Shared Function getSelectionSet(ByVal ed As Editor, ByVal LayerFilter As String, ByVal ModelSpaceOnly As Boolean, ByVal ManualSelection As Boolean, ByVal SelectMessage As String) As SelectionSet
            Return SelectFiltered(ed, ModelSpaceOnly, ManualSelection, SelectMessage, New TypedValue(8, LayerFilter.Replace(";", ",")))
        End Function

        ''' <summary>The block references whose block name matches BlockNames and whose layer matches
        ''' LayerFilter (wild-cards, ',' or ';' lists), or with ManualSelection of those the user selects; Nothing
        ''' when none match.</summary>
        Public Shared Function getSelectionSet_ByBlockNames(ByVal ed As Editor, ByVal BlockNames As String, Optional ByVal LayerFilter As String = "*", Optional ByVal ModelSpaceOnly As Boolean = False, Optional ByVal ManualSelection As Boolean = False, Optional ByVal SelectMessage As String = "") As SelectionSet
            Return SelectFiltered(ed, ModelSpaceOnly, ManualSelection, SelectMessage, New TypedValue(0, "INSERT"), New TypedValue(2, BlockNames.Replace(";", ",")), New TypedValue(8, LayerFilter.Replace(";", ",")))
        End Function

        ''' <summary>The entities whose DXF name matches ObjectType and whose layer matches LayerFilter
        ''' (wild-cards, ',' or ';' lists); all of them, or those the user picks. Nothing when none.</summary>
        Public Shared Function getSelectionSet_ByObjectType(ByVal ed As Editor, ByVal ObjectType As String, ByVal LayerFilter As String, ByVal ModelSpaceOnly As Boolean, ByVal ManualSelection As Boolean, ByVal SelectMessage As String) As SelectionSet
            Return SelectFiltered(ed, ModelSpaceOnly, ManualSelection, SelectMessage, New TypedValue(0, ObjectType), New TypedValue(8, LayerFilter.Replace(";", ",")))
        End Function

        ''' <summary>The curves of the kinds asked for (lightweight and 2D/3D polylines, lines, arcs, circles)
        ''' on the layers matching LayerFilter; all of them, or those the user picks. Empty when none.</summary>
        Public Shared Function selectMultipleCurves(ByVal doc As Document, ByVal SelectMessage As String, ByVal LayerFilter As String, ByVal ModelSpaceOnly As Boolean, ByVal ManualSelection As Boolean, ByVal Polylines As Boolean, ByVal Lines As Boolean, ByVal Arcs As Boolean, ByVal Circles As Boolean) As ObjectIdCollection
            Dim types As New List(Of String)
            If Polylines Then types.Add("LWPOLYLINE,POLYLINE")
            If Lines Then types.Add("LINE")
            If Arcs Then types.Add("ARC")
            If Circles Then types.Add("CIRCLE")
            Dim ss As SelectionSet = If(types.Count = 0, Nothing, getSelectionSet_ByObjectType(doc.Editor, String.Join(",", types), LayerFilter, ModelSpaceOnly, ManualSelection, SelectMessage))
            Return New ObjectIdCollection(If(ss Is Nothing, New ObjectId() {}, ss.GetObjectIds))
        End Function

        Private Shared Function SelectFiltered(ByVal ed As Editor, ByVal ModelSpaceOnly As Boolean, ByVal ManualSelection As Boolean, ByVal SelectMessage As String, ByVal ParamArray filter As TypedValue()) As SelectionSet
            Dim values As New List(Of TypedValue)(filter)
            If ModelSpaceOnly Then values.Add(New TypedValue(67, 0))
            Dim res As PromptSelectionResult = If(ManualSelection, ed.GetSelection(New PromptSelectionOptions With {.MessageForAdding = SelectMessage}, New SelectionFilter(values.ToArray)), ed.SelectAll(New SelectionFilter(values.ToArray)))
            Return If(res.Status = PromptStatus.OK, res.Value, Nothing)
        End Function

        ''' <summary>The objects of the selection, opened in the transaction; empty for Nothing.</summary>
        Public Shared Function SelectionSet_to_DBObjectCollection(ByVal ss As SelectionSet, ByVal tr As Transaction, Optional ByVal mode As OpenMode = OpenMode.ForRead) As DBObjectCollection
            Dim objs As New DBObjectCollection
            If ss IsNot Nothing Then
                For Each id As ObjectId In ss.GetObjectIds
                    objs.Add(tr.GetObject(id, mode))
                Next
            End If
            Return objs
        End Function

        ''' <summary>The objects of the ids, opened in the transaction; empty for Nothing.</summary>
        Public Shared Function DBObjectIDCollection_to_DBObjectCollection(ByVal ids As ObjectIdCollection, ByVal tr As Transaction, Optional ByVal mode As OpenMode = OpenMode.ForRead) As DBObjectCollection
            Dim objs As New DBObjectCollection
            If ids IsNot Nothing Then
                For Each id As ObjectId In ids
                    objs.Add(tr.GetObject(id, mode))
                Next
            End If
            Return objs
        End Function

    End Class

End Namespace
