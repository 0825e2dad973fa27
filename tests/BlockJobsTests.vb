''' <summary>The block jobs (replace, explode, un-mirror, insert, stretch, door replace), run through the
''' start; jig and pick answers on standard input.</summary>
Public Class BlockJobsTests

    Private Shared ReadOnly Lf As String = vbLf
    ' DOOR: a line and attribute NR; at 10,0 on DOORS (100, NR "12" 101); a line (102) in model space.
    Private Shared ReadOnly Doors As String = String.Join(Lf,
        "LayerTableRecord Name=DOORS", "BlockTableRecord Name=DOOR", "Line StartPoint=0,0,0 EndPoint=1,0,0", "AttributeDefinition Tag=NR TextString=? Position=0,1,0",
        "BlockTableRecord Name=*Model_Space",
        "BlockReference Handle=100 BlockTableRecord=DOOR Position=10,0,0 Layer=DOORS", "AttributeReference Tag=NR TextString=12 Position=10,1,0",
        "Line Handle=102 StartPoint=0,0,0 EndPoint=5,5,0")

    Private Shared Function Obj(Of T As DBObject)(d As Drawing, handle As Long) As T
        Return d.Open(Of T)(d.Saved.GetObjectId(False, New Handle(handle), 0))
    End Function

    <Fact> Public Sub Blockstretch_ScalesEachAxisByTheRatioOfTheDistancesFromTheInsertionPoint()
        Dim d As New Drawing(Doors)
        Assert.Contains("Result: True", d.Run("CADBLOCK_Blockstretch", "100" & Lf & "11,0" & Lf & "12,2" & Lf & "cancel" & Lf))
        Dim s = Obj(Of BlockReference)(d, &H100).ScaleFactors
        Assert.Equal({2.0, 1.0, 1.0}, {s.X, s.Y, s.Z})
        d.Run("CADBLOCK_Blockstretch", "100" & Lf & "11,0" & Lf & "cancel" & Lf)
        Assert.Equal(1.0, Obj(Of BlockReference)(d, &H100).ScaleFactors.X)
    End Sub

    <Fact> Public Sub EntityInBlockList_IsRefusedByTheLicenceCheck()
        Dim d As New Drawing(Doors)
        Dim out = d.Run("CADBLOCK_EntityInBlockList", "100" & Lf)
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", out)
        Assert.Contains("Result: False", out)
    End Sub

    <Fact> Public Sub BlockNormalToPositiveZ_TurnsTheNormalUpAndMirrorsAboutTheBlocksYAxisKeepingTheAttributes()
        ' DOOR at 10,0 turned 30° with normal -Z (100, NR at 9,2: 101); one with +Z (103) stays as it is.
        Dim d As New Drawing(Doors.Replace("Layer=DOORS", "Rotation=0.5235987755982988 Normal=0,0,-1").Replace("Position=10,1,0", "Position=9,2,0 Handle=101") & Lf &
                             "BlockReference Handle=103 BlockTableRecord=DOOR Position=20,0,0 Rotation=0.5")
        Dim before = New Point3d(1, 0, 0).TransformBy(Matrix3d.PlaneToWorld(New Vector3d(0, 0, -1)) * Matrix3d.Displacement(New Vector3d(-10, 0, 0)) * Matrix3d.Rotation(Math.PI / 6, Vector3d.ZAxis, Point3d.Origin))
        Assert.Contains("Result: True", d.Run("BlockNormalToPositiveZ"))
        Dim r = Obj(Of BlockReference)(d, &H100)
        Assert.True(r.Normal.IsEqualTo(Vector3d.ZAxis))
        Assert.True(r.Position.IsEqualTo(New Point3d(10, 0, 0)))
        Assert.Equal(11 * Math.PI / 6, r.Rotation, 9)
        ' The block's Y axis lands where it was, its X axis on the other side of it.
        Assert.True(New Point3d(0, 1, 0).TransformBy(r.BlockTransform).IsEqualTo(New Point3d(10.5, Math.Sqrt(3) / 2, 0)))
        Assert.True(New Point3d(1, 0, 0).TransformBy(r.BlockTransform).IsEqualTo(New Point3d(20 - before.X, -before.Y, 0)))
        Assert.True(Obj(Of AttributeReference)(d, &H101).Position.IsEqualTo(New Point3d(9, 2, 0)))
        Assert.Equal(0.5, Obj(Of BlockReference)(d, &H103).Rotation)
    End Sub

End Class
