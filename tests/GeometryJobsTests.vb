''' <summary>The geometry jobs through the start: line breaks, islands, vertex add; the keyhole join.</summary>
Public Class GeometryJobsTests

    Private Shared ReadOnly Lf As String = vbLf
    ''' <summary>
    ''' Read as layer;direction pairs, this ranks WALL before DUCT in both directions. The tests
    ''' expect the line of the later-listed pair to be the one cut at a crossing.
    ''' </summary>
    Private Const Hierarchy As String = "BreakLayerHierarchy=WALL;H;WALL;V;DUCT;H;DUCT;V"
    ' A vertical WALL line crossed by a horizontal DUCT line; a DUCT line ending on the WALL line.
    Private Shared ReadOnly Cross As String = String.Join(Lf, "LayerTableRecord Name=WALL", "LayerTableRecord Name=DUCT",
        "Line Handle=100 StartPoint=5,-5,0 EndPoint=5,5,0 Layer=WALL", "Line Handle=101 StartPoint=0,0,0 EndPoint=10,0,0 Layer=DUCT Color=3",
        "Line Handle=102 StartPoint=5,5,0 EndPoint=8,5,0 Layer=DUCT")

    ''' <summary>
    ''' Gives each line as "layer:x1,y1-x2,y2" in ordinal order, so the asserts don't depend on
    ''' entity order. Coordinates use default Double formatting, so 4 prints as "4".
    ''' </summary>
    Private Shared Function Lines(d As Drawing) As String()
        Return d.Entities().OfType(Of Line).Select(Function(l) l.Layer & ":" & l.StartPoint.X & "," & l.StartPoint.Y & "-" & l.EndPoint.X & "," & l.EndPoint.Y).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    <Fact> Public Sub BreakCrossingLines_CutsAGapIntoTheLowerRankedLineOnly()
        Dim d As New Drawing(Cross)
        Assert.Contains("Result: True", d.Run("BreakCrossingLines " & Hierarchy & " BreakDistance=2"))
        Assert.Equal({"DUCT:0,0-4,0", "DUCT:5,5-8,5", "DUCT:6,0-10,0", "WALL:5,-5-5,5"}, Lines(d))
        Assert.True(d.Entities().OfType(Of Line).Where(Function(l) l.Layer = "DUCT" AndAlso l.StartPoint.Y = 0).All(Function(l) l.Color.ColorIndex = 3))
    End Sub

    <Fact> Public Sub BreakCrossingLines_RanksByTheListAndStopsOnBadSettings()
        Dim d As New Drawing(Cross)
        d.Run("BreakCrossingLines BreakLayerHierarchy=DUCT;H;WALL;V BreakDistance=2")
        Assert.Equal({"DUCT:0,0-10,0", "DUCT:5,5-8,5", "WALL:5,-5-5,-1", "WALL:5,1-5,5"}, Lines(d))
        ' A direction not listed for a layer leaves its crossings alone.
        d.Run("BreakCrossingLines BreakLayerHierarchy=WALL;H;DUCT;H BreakDistance=2")
        ' The WALL line is whole again here, so as the asserts show, each Run starts from the
        ' drawing built in the constructor rather than from the previous run's result.
        Assert.Equal({"DUCT:0,0-10,0", "DUCT:5,5-8,5", "WALL:5,-5-5,5"}, Lines(d))
        Assert.Contains("Break-Distance is not > 0.0", d.Run("BreakCrossingLines " & Hierarchy & " BreakDistance=0"))
        ' The single run is expected to report both faults: the pair with the unknown letter X,
        ' near 'DUCT', and a list that then holds fewer than two items.
        Dim out = d.Run("BreakCrossingLines BreakLayerHierarchy=WALL;H;DUCT;X BreakDistance=2")
        Assert.Contains("Error in list of Break-LayerHierarchy (near 'DUCT')", out)
        Assert.Contains("At least 2 Break-LayerHierarchy items needed", out)
    End Sub

    <Fact> Public Sub BreakCrossingLines_BreaksAClosedPolylineAndDropsACurveTheGapCovers()
        Dim d As New Drawing(Cross & Lf & "Polyline Handle=103 VertexList=2,-2;8,-2;8,2;2,2 Closed=True Layer=DUCT" & Lf &
                             "Line Handle=104 StartPoint=4.5,-3,0 EndPoint=5.5,-3,0 Layer=DUCT")
        Assert.Contains("Result: True", d.Run("BreakCrossingLines " & Hierarchy & " BreakDistance=2"))
        Dim pieces = d.Entities().OfType(Of Polyline).ToList()
        Assert.Equal(4, pieces.Count)
        Assert.True(pieces.All(Function(p) Not p.Closed AndAlso p.Layer = "DUCT"))
        Assert.Equal(20 - 4 * 2, pieces.Sum(Function(p) p.GetDistanceAtParameter(p.EndParam)), 6)
        Assert.DoesNotContain("DUCT:4.5,-3-5.5,-3", Lines(d))
    End Sub

    <Fact> Public Sub BreakCrossingLines_AGapAcrossTheStartOfAClosedPolylineWrapsRoundIt()
        ' Crossings 0.5 after and 0.5 before the start vertex.
        For Each x In {"4.5", "5.5"}
            ' The vertex list starts at x,-2 and closes back from 2,-2. A crossing at 5,-2
            ' therefore falls on the first segment for x=4.5 and on the closing segment for x=5.5.
            Dim d As New Drawing(String.Join(Lf, "LayerTableRecord Name=WALL", "LayerTableRecord Name=DUCT", "Line StartPoint=5,-10,0 EndPoint=5,10,0 Layer=WALL",
                                             "Polyline VertexList=" & x & ",-2;8,-2;8,2;2,2;2,-2 Closed=True Layer=DUCT"))
            Assert.Contains("Result: True", d.Run("BreakCrossingLines " & Hierarchy & " BreakDistance=2"))
            ' Rounding to 6 places lets the computed cut points print as 4 and 6.
            Dim pieces = d.Entities().OfType(Of Polyline).Select(Function(p) String.Join(";", Enumerable.Range(0, p.NumberOfVertices).Select(Function(i) Math.Round(p.GetPoint2dAt(i).X, 6) & "," & Math.Round(p.GetPoint2dAt(i).Y, 6))))
            ' Either way there are exactly two pieces. The gap 4..6 on y=-2 swallows the start
            ' vertex, so no third piece is left around it.
            Assert.Equal({"4,2;2,2;2,-2;4,-2", "6,-2;8,-2;8,2;6,2"}, pieces.OrderBy(Function(s) s, StringComparer.Ordinal))
        Next
    End Sub

    ' An outer square on OUT with an island of area 6 and one of area 1 on IN.
    Private Shared ReadOnly Islands As String = String.Join(Lf, "LayerTableRecord Name=OUT", "LayerTableRecord Name=IN",
        "Polyline Handle=100 VertexList=0,0;20,0;20,20;0,20 Closed=True Layer=OUT",
        "Polyline Handle=101 VertexList=2,2;5,2;5,4;2,4 Closed=True Layer=IN",
        "Polyline Handle=102 VertexList=15,15;16,15;16,16;15,16 Closed=True Layer=IN")

    ''' <summary>
    ''' The outline is 20x20, area 400; island 101 is 3x2, area 6; island 102 is 1x1, area 1.
    ''' </summary>
    <Fact> Public Sub IslandGenerate_ReplacesTheOutlineByAKeyholePolylineAndErasesSmallIslands()
        Dim d As New Drawing(Islands)
        Assert.Contains("Result: True", d.Run("IslandGenerate OuterLayer=OUT InnerLayer=IN MaxSize_DeleteIsland=2"))
        Dim polys = d.Entities().OfType(Of Polyline).ToList()
        ' Outline 100 is replaced by the new polyline 103. Island 102, with area 1 under
        ' MaxSize_DeleteIsland 2, is erased, while island 101, with area 6, stays.
        Assert.Equal({"101", "103"}, polys.Select(Function(p) p.Handle.ToString()).ToArray())
        Dim k = polys(1)
        Assert.True(k.Closed AndAlso k.Layer = "OUT" AndAlso k.ColorIndex = 6)
        ' 400 - 6 - 1 = 393: both islands are cut out of the keyhole polyline, including the one
        ' that is erased.
        Assert.Equal(400 - 6 - 1, k.Area, 6)
        Assert.Equal(17, k.NumberOfVertices)
    End Sub

    <Fact> Public Sub IslandGenerate_ABlankInnerLayerJoinsTheIslandsOfEveryLayer()
        For Each groups In {"", " UseGroups=True"}
            Dim d As New Drawing(Islands & Lf & "Group Name=G1 Entities=#100;#101;#102")
            ' With InnerLayer blank, the islands on IN still join the OUT outline, with or without
            ' UseGroups and group G1 holding all three.
            Assert.Contains("Result: True", d.Run("IslandGenerate OuterLayer=OUT InnerLayer= MaxSize_DeleteIsland=2" & groups))
            Assert.Equal(400 - 6 - 1, d.Entities().OfType(Of Polyline).Single(Function(p) p.Layer = "OUT").Area, 6)
        Next
    End Sub

    <Fact> Public Sub IslandGenerate_AnErrorInOneGroupCommitsNothing()
        ' The second group's one-vertex polyline fails the run after the first group is joined.
        Dim d As New Drawing(Islands & Lf & "Polyline Handle=104 VertexList=30,0;40,0;40,10;30,10 Closed=True Layer=OUT" & Lf & "Polyline Handle=105 VertexList=35,5 Layer=IN" & Lf &
                             "Group Name=G1 Entities=#100;#101;#102" & Lf & "Group Name=G2 Entities=#104;#105")
        Assert.Contains("Result: False", d.Run("IslandGenerate OuterLayer=OUT InnerLayer=IN UseGroups=True MaxSize_DeleteIsland=2"))
        ' Five entities are 100, 101, 102, 104 and 105 unchanged. The join already done for G1 is
        ' not kept once G2 fails.
        Assert.Equal(5, d.Entities().Count)
    End Sub

    <Fact> Public Sub IslandGenerate_WithoutInnerCurvesLeavesTheOutline()
        Dim d As New Drawing(Islands)
        Assert.Contains("Result: True", d.Run("IslandGenerate OuterLayer=OUT InnerLayer=NONE"))
        ' The drawing has no layer NONE, so no inner curves are found and all three polylines
        ' stay.
        Assert.Equal(3, d.Entities().Count)
    End Sub

    <Fact> Public Sub CombinePolys_JoinsTheNearestVerticesOuterClockwiseInnerAnticlockwise()
        ' Builds the square of side s from x,y, listed anticlockwise with the first point repeated
        ' to close it: five points.
        Dim sq = Function(x As Double, y As Double, s As Double) New Point3dCollection({New Point3d(x, y, 0), New Point3d(x + s, y, 0), New Point3d(x + s, y + s, 0), New Point3d(x, y + s, 0), New Point3d(x, y, 0)})
        Dim pts = TORTERIO.CBox.mmath.CombinePolys(sq(0, 0, 10), sq(6, 6, 2)).Cast(Of Point3d).Select(Function(p) p.X & "," & p.Y).ToArray()
        ' The nearest vertex pair is 10,10 and 8,8 (distance √8), closer than 0,0 and 6,6 (√72).
        ' The bridge between them is walked there and back. The outer ring comes out reversed to
        ' clockwise, 0,0;0,10;10,10, and the inner ring anticlockwise from 8,8.
        Assert.Equal({"0,0", "0,10", "10,10", "8,8", "6,8", "6,6", "8,6", "8,8", "10,10", "10,0", "0,0"}, pts)
    End Sub

    ''' <summary>
    ''' Unlike the rounding in the closed-polyline test, prints raw coordinates, which fits the
    ''' exact values of these edits.
    ''' </summary>
    Private Shared Function Vertices(p As Polyline) As String
        Return String.Join(";", Enumerable.Range(0, p.NumberOfVertices).Select(Function(i) p.GetPoint2dAt(i).X & "," & p.GetPoint2dAt(i).Y))
    End Function

    Private Const Square As String = "Polyline Handle=100 VertexList=0,0;10,0;10,10;0,10"

    <Fact> Public Sub PolyVertexAdd_AddsAVertexWhereTheJigLeavesIt()
        Dim d As New Drawing(Square)
        ' Input lines: the polyline handle, the point 10,5 on the segment 10,0→10,10, the point
        ' where the drag is released, and an empty line to finish. The new vertex lands between
        ' 10,0 and 10,10.
        Assert.Contains("Result: True", d.Run("CADDIV_PolyVertexAdd", "100" & Lf & "10,5" & Lf & "12,5" & Lf & Lf))
        Assert.Equal("0,0;10,0;12,5;10,10;0,10", Vertices(d.Entities().OfType(Of Polyline).Single()))
        ' Escape during the drag adds nothing.
        d.Run("CADDIV_PolyVertexAdd", "100" & Lf & "10,5" & Lf & "cancel" & Lf)
        ' Checked against the square as built, since each Run starts from the constructor's
        ' drawing.
        Assert.Equal("0,0;10,0;10,10;0,10", Vertices(d.Entities().OfType(Of Polyline).Single()))
    End Sub

    <Fact> Public Sub PolyVertexAdd_IntoAnArcSegmentGivesTwoStraightSegments()
        ' The third number on 10,0 is its bulge. Bulge 1 makes the segment to 10,10 a half circle
        ' about 10,5 of radius 5, running anticlockwise through 15,5, which is picked next.
        Dim d As New Drawing("Polyline Handle=100 VertexList=0,0;10,0,1;10,10;0,10")
        d.Run("CADDIV_PolyVertexAdd", "100" & Lf & "15,5" & Lf & "16,5" & Lf & Lf)
        Dim p = d.Entities().OfType(Of Polyline).Single()
        Assert.Equal("0,0;10,0;16,5;10,10;0,10", Vertices(p))
        ' After the insert, both segments around 16,5 are straight, with bulge 0.
        Assert.Equal({0.0, 0.0}, {p.GetBulgeAt(1), p.GetBulgeAt(2)})
    End Sub

    <Fact> Public Sub PolyVertexAdd_OnTheClosingSegmentOfAClosedPolyline()
        Dim d As New Drawing(Square & " Closed=True")
        ' 0,5 lies on the closing segment 0,10→0,0. The new vertex is expected at the end of the
        ' vertex list, after 0,10.
        Dim out = d.Run("CADDIV_PolyVertexAdd", "100" & Lf & "0,5" & Lf & "-2,5" & Lf & Lf)
        Assert.DoesNotContain("Error", out)
        Assert.Equal("0,0;10,0;10,10;0,10;-2,5", Vertices(d.Entities().OfType(Of Polyline).Single()))
    End Sub

    <Fact> Public Sub BoundaryByBlock_IsRefusedByTheLicenceCheck()
        Dim d As New Drawing("BlockTableRecord Name=ROOM" & Lf & "BlockTableRecord Name=*Model_Space" & Lf & "BlockReference Handle=101 BlockTableRecord=ROOM Position=5,5,0")
        Dim out = d.Run("_BoundaryByBlock")
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", out)
        Assert.Contains("Result: False", out)
        ' The refused job must leave the only block reference as it was, still visible.
        Assert.True(d.Entities().Single().Visible)
    End Sub

End Class
