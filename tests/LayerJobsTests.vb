
''' <summary>The layer jobs and the layer filters of the selection helpers, run through the start.</summary>
Public Class LayerJobsTests

    ''' <summary>One line on each layer in model space, one on A1 in paper space.</summary>
    Private Const Layers As String = "LayerTableRecord Name=A1" & vbLf & "LayerTableRecord Name=AB" & vbLf & "LayerTableRecord Name=B" & vbLf &
        "LayerTableRecord Name=C-2" & vbLf & "LayerTableRecord Name=D#" & vbLf &
        "Line Layer=A1" & vbLf & "Line Layer=AB" & vbLf & "Line Layer=B" & vbLf & "Line Layer=C-2" & vbLf & "Line Layer=D#" & vbLf &
        "BlockTableRecord Name=*Paper_Space" & vbLf & "Line Layer=A1"

    ''' <summary>Layer WALL used in model space, in block BLK and by an attribute of a block on layer X.</summary>
    Private Const Wall As String = "LayerTableRecord Name=WALL Color=3" & vbLf & "LayerTableRecord Name=WALLS Color=5" & vbLf & "LayerTableRecord Name=X" & vbLf &
        "BlockTableRecord Name=BLK" & vbLf & "Line Layer=WALL" & vbLf & "Line Layer=X" & vbLf &
        "BlockTableRecord Name=*Model_Space" & vbLf & "Line Layer=WALL" & vbLf & "Line Layer=WALLS" & vbLf &
        "BlockReference BlockTableRecord=BLK Layer=X" & vbLf & "AttributeReference Tag=NR Layer=WALL"

    ''' <summary>
    ''' Lists the layers of a block's entities in their order, model space by default. Each block
    ''' reference is followed by the layers of its attribute references, opened through its
    ''' AttributeCollection.
    ''' </summary>
    Private Shared Function LayersLeft(d As Drawing, Optional block As String = BlockTableRecord.ModelSpace) As String
        Dim all = d.Entities(block).SelectMany(Function(e) If(TypeOf e Is BlockReference, {e}.Concat(DirectCast(e, BlockReference).AttributeCollection.Cast(Of ObjectId).Select(Function(i) d.Open(Of Entity)(i))), {e}))
        Return String.Join(",", all.Select(Function(e) e.Layer))
    End Function

    ''' <summary>
    ''' Looks up the name in the layer table of d.Saved.
    ''' </summary>
    Private Shared Function HasLayer(d As Drawing, name As String) As Boolean
        Return d.Open(Of LayerTable)(d.Saved.LayerTableId).Has(name)
    End Function

    <Fact> Public Sub DelByLayer_ErasesModelSpaceObjectsOnMatchingLayers()
        Dim d As New Drawing(Layers)
        Dim out = d.Run("DelByLayer LayerName=A*;B")
        Assert.Contains("Objects erased: 3", out)
        ' A*;B matches A1, AB and B in model space, three objects. The paper space A1 line stays,
        ' so by default only model space is searched.
        Assert.Equal("C-2,D#", LayersLeft(d))
        Assert.Equal("A1", LayersLeft(d, BlockTableRecord.PaperSpace))
    End Sub

    <Theory>
    <InlineData("a?", False, "B,C-2,D#|")>
    <InlineData("A#", False, "AB,B,C-2,D#|")>
    <InlineData("?@", False, "A1,B,C-2,D#|A1")>
    <InlineData("C.#,D`#", False, "A1,AB,B|A1")>
    <InlineData("~A*", False, "A1,AB|A1")>
    <InlineData("[B-C]*,[~A]?", False, "A1,AB|A1")>
    <InlineData("~A*,A1", True, "AB|A1")>
    Public Sub LayerFilters_Wildcards_Lists_Negation_ModelSpaceOrAll(filter As String, modelOnly As Boolean, left As String)
        Dim d As New Drawing(Layers)
        d.Run("DelByLayer LayerName=" & filter & " ModelspaceOnly=" & modelOnly)
        Assert.Equal(left, LayersLeft(d) & "|" & LayersLeft(d, BlockTableRecord.PaperSpace))
    End Sub

    <Fact> Public Sub DelByLayer_BlankFilterStopsWithItsMessageAndFalse()
        Dim d As New Drawing(Layers)
        Dim out = d.Run("DelByLayer LayerName=")
        Assert.Contains("No (valid) layername defined", out)
        Assert.Contains("Result: False", out)
    End Sub

    <Fact> Public Sub DeleteLayer_ErasesTheLayersAndTheirObjects_AlsoInBlocksAndAttributes()
        ' X is listed again as locked, after Wall. The only X2 object is in paper space.
        Dim d As New Drawing("LayerTableRecord Name=X2" & vbLf & Wall & vbLf & "LayerTableRecord Name=X IsLocked=True" & vbLf & "BlockTableRecord Name=*Paper_Space" & vbLf & "Line Layer=X2")
        Assert.Contains("Result: True", d.Run("DeleteLayer Layername=WALL;X2"))
        Assert.False(HasLayer(d, "WALL") OrElse HasLayer(d, "X2"))
        ' Model space held lines on WALL and WALLS, a reference on X and its attribute on WALL.
        ' The attribute goes with WALL, and the reference on X stays.
        Assert.Equal("WALLS,X", LayersLeft(d))
        ' BLK loses its WALL line and keeps X. Paper space loses the X2 line and gives an empty
        ' string.
        Assert.Equal("X", LayersLeft(d, "BLK") & LayersLeft(d, BlockTableRecord.PaperSpace))
        ' Layer 0 alone: its model space objects go, the block definitions keep theirs.
        Dim z As New Drawing("LayerTableRecord Name=0" & vbLf & "BlockTableRecord Name=*Model_Space" & vbLf & "Line Layer=0" & vbLf & "BlockTableRecord Name=DOOR" & vbLf & "Line Layer=0")
        Assert.Contains("Result: True", z.Run("DeleteLayer Layername=0"))
        ' "|0" reads as empty model space and the DOOR block still holding its line on layer 0.
        Assert.Equal("|0", LayersLeft(z) & "|" & LayersLeft(z, "DOOR"))
    End Sub

    <Fact> Public Sub LayerRename_ToAnExistingLayer_MovesEverythingWithAttributesAndErasesTheOld()
        Dim d As New Drawing(Wall)
        Dim out = d.Run("LayerRename OldLayerName=WALL NewLayerName=WALLS")
        Assert.DoesNotContain("[Error]", out)
        Assert.False(HasLayer(d, "WALL"))
        ' Everything on WALL, the attribute of the X reference included, is expected on WALLS, in
        ' the original entity order.
        Assert.Equal("WALLS,WALLS,X,WALLS", LayersLeft(d))
        Assert.Equal("WALLS,X", LayersLeft(d, "BLK"))
    End Sub

    <Fact> Public Sub LayerRename_ACaseOnlyRenameRenamesTheLayer()
        Dim d As New Drawing(Wall)
        Dim out = d.Run("LayerRename OldLayerName=WALL NewLayerName=Wall")
        Assert.DoesNotContain("[Error]", out)
        ' The layer is still found under "WALL", so lookup by name ignores case. The same record
        ' now carries the name "Wall" and keeps colour 3.
        Assert.Equal("Wall", d.Layer("WALL").Name)
        Assert.Equal(3, d.Layer("Wall").Color.ColorIndex)
    End Sub

    <Fact> Public Sub LayerRenameList_RenamesOrMergesEachLine_ACaseOnlyLineRenames()
        Dim d As New Drawing(Wall & vbLf & "LayerTableRecord Name=old" & vbLf & "LayerTableRecord Name=LK IsLocked=True" & vbLf & "Line Layer=LK")
        File.WriteAllText(d.FilePath("layers.cfg"), "WALL|WALLS" & vbLf & "X,Y" & vbLf & "bad line" & vbLf & "old;OLD")
        Dim out = d.Run("LayerRenameList CFGFile=" & d.FilePath("layers.cfg"))
        Assert.Contains("Line invalid/ignored: 3", out)
        Assert.Contains("Result: True", out)
        Assert.False(HasLayer(d, "WALL"))
        ' WALL merges into WALLS, X is renamed to Y, and the line on locked LK, which no cfg line
        ' names, stays last.
        Assert.Equal("WALLS,WALLS,Y,WALLS,LK", LayersLeft(d))
        Assert.Equal("OLD", d.Layer("old").Name)
    End Sub

    <Fact> Public Sub LayerRenameList_AWrongExtensionOrAMissingFileStopsTheRun()
        Dim d As New Drawing(Wall)
        File.WriteAllText(d.FilePath("layers.doc"), "WALL;W2")
        Dim out = d.Run("LayerRenameList CFGFile=" & d.FilePath("layers.doc"))
        Assert.Contains("CFG-file is invalid", out)
        Assert.Contains("Result: False", out)
        ' The .doc file is refused before anything is read, so WALL survives.
        Assert.True(HasLayer(d, "WALL"))
        out = d.Run("LayerRenameList CFGFile=" & d.FilePath("missing.cfg"))
        Assert.Contains("CFG-file does not exist", out)
        Assert.Contains("Result: False", out)
    End Sub

    <Fact> Public Sub ClosePolys_ClosesOpenPolylinesOnMatchingLayersOnly()
        Dim d As New Drawing("LayerTableRecord Name=P1" & vbLf & "LayerTableRecord Name=Q" & vbLf &
            "Polyline Layer=P1 VertexList=0,0;1,0;1,1" & vbLf & "Polyline2d Layer=P1 PointList=0,0,0;1,0,0;1,1,0" & vbLf &
            "Polyline3d Layer=P1 PointList=0,0,0;1,0,1;1,1,0" & vbLf & "Polyline Layer=Q VertexList=0,0;1,0;1,1")
        Assert.Contains("Result: True", d.Run("ClosePolys LayerName=P*"))
        ' P* matches P1 only. The lightweight, 2d and 3d polylines there are all closed, and the Q
        ' polyline stays open.
        Assert.Equal({True, True, True, False}, d.Entities().Select(Function(e) DirectCast(e, Curve).Closed))
    End Sub

    <Fact> Public Sub DrawOrderByLayer_IsRefusedByTheLicenceCheck()
        Dim d As New Drawing(Layers)
        Dim out = d.Run("DrawOrderByLayer Layernames_toTop=A1")
        Assert.Contains("Module not activated (", out)
        Assert.Contains("Result: False", out)
    End Sub

End Class
