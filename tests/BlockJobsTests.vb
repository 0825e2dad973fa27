''' <summary>The block jobs (replace, explode, un-mirror, insert, stretch, door replace), run through the
''' start; jig and pick answers on standard input.</summary>
Public Class BlockJobsTests

    ''' <summary>
    ''' Records and jig or pick answers are joined with a bare line feed.
    ''' </summary>
    Private Shared ReadOnly Lf As String = vbLf
    ' DOOR: a line and attribute NR; at 10,0 on DOORS (100, NR "12" 101); a line (102) in model space.
    Private Shared ReadOnly Doors As String = String.Join(Lf,
        "LayerTableRecord Name=DOORS", "BlockTableRecord Name=DOOR", "Line StartPoint=0,0,0 EndPoint=1,0,0", "AttributeDefinition Tag=NR TextString=? Position=0,1,0",
        "BlockTableRecord Name=*Model_Space",
        "BlockReference Handle=100 BlockTableRecord=DOOR Position=10,0,0 Layer=DOORS", "AttributeReference Tag=NR TextString=12 Position=10,1,0",
        "Line Handle=102 StartPoint=0,0,0 EndPoint=5,5,0")

    <Fact> Public Sub Blockstretch_ScalesEachAxisByTheRatioOfTheDistancesFromTheInsertionPoint()
        Dim d As New Drawing(Doors)
        ' Picks 100 at 10,0, then 11,0 and 12,2. X scales by (12-10)/(11-10) = 2. The first
        ' point's Y distance is zero, and Y stays 1.
        Assert.Contains("Result: True", d.Run("CADBLOCK_Blockstretch", "100" & Lf & "11,0" & Lf & "12,2" & Lf & "cancel" & Lf))
        Dim s = Obj(Of BlockReference)(d, &H100).ScaleFactors
        Assert.Equal({2.0, 1.0, 1.0}, {s.X, s.Y, s.Z})
        ' Cancelling after the first point leaves the X factor at 1.
        d.Run("CADBLOCK_Blockstretch", "100" & Lf & "11,0" & Lf & "cancel" & Lf)
        Assert.Equal(1.0, Obj(Of BlockReference)(d, &H100).ScaleFactors.X)
    End Sub

    <Fact> Public Sub EntityInBlockList_IsRefusedByTheLicenceCheck()
        Dim d As New Drawing(Doors)
        Dim out = d.Run("CADBLOCK_EntityInBlockList", "100" & Lf)
        ' The job stops at the licence check and reports False.
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", out)
        Assert.Contains("Result: False", out)
    End Sub

    <Fact> Public Sub BlockNormalToPositiveZ_TurnsTheNormalUpAndMirrorsAboutTheBlocksYAxisKeepingTheAttributes()
        ' DOOR at 10,0 turned 30° with normal -Z (100, NR at 9,2: 101); one with +Z (103) stays as it is.
        Dim d As New Drawing(Doors.Replace("Layer=DOORS", "Rotation=0.5235987755982988 Normal=0,0,-1").Replace("Position=10,1,0", "Position=9,2,0 Handle=101") & Lf &
                             "BlockReference Handle=103 BlockTableRecord=DOOR Position=20,0,0 Rotation=0.5")
        ' Where block point 1,0,0 lay before, built as the reference's transform. The point is
        ' turned π/6, then displaced by -10 along the OCS X axis, then taken to world by the -Z
        ' plane. That plane's X axis runs along world -X, so world 10,0 is -10,0 there. The result
        ' is about (9.134, 0.5, 0).
        Dim before = New Point3d(1, 0, 0).TransformBy(Matrix3d.PlaneToWorld(New Vector3d(0, 0, -1)) * Matrix3d.Displacement(New Vector3d(-10, 0, 0)) * Matrix3d.Rotation(Math.PI / 6, Vector3d.ZAxis, Point3d.Origin))
        Assert.Contains("Result: True", d.Run("BlockNormalToPositiveZ"))
        Dim r = Obj(Of BlockReference)(d, &H100)
        Assert.True(r.Normal.IsEqualTo(Vector3d.ZAxis))
        Assert.True(r.Position.IsEqualTo(New Point3d(10, 0, 0)))
        ' Normal +Z and position 10,0 stay, and the rotation becomes 11π/6, that is -30° kept
        ' within 0..2π.
        Assert.Equal(11 * Math.PI / 6, r.Rotation, 9)
        ' The block's Y axis lands where it was, its X axis on the other side of it.
        Assert.True(New Point3d(0, 1, 0).TransformBy(r.BlockTransform).IsEqualTo(New Point3d(10.5, Math.Sqrt(3) / 2, 0)))
        ' The old X-axis point is reflected through the insertion point: 20 - 9.134 and -0.5 give
        ' about (10.866, -0.5), which is 10,0 plus the -30° direction.
        Assert.True(New Point3d(1, 0, 0).TransformBy(r.BlockTransform).IsEqualTo(New Point3d(20 - before.X, -before.Y, 0)))
        ' The attribute keeps its world position.
        Assert.True(Obj(Of AttributeReference)(d, &H101).Position.IsEqualTo(New Point3d(9, 2, 0)))
        ' 103 already has +Z and keeps rotation 0.5.
        Assert.Equal(0.5, Obj(Of BlockReference)(d, &H103).Rotation)
    End Sub

    <Fact> Public Sub BlockNormalToPositiveZ_KeepsTheReferencesOfEveryLayoutUnlessScanLayouts()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=DOOR", "Line EndPoint=1,0,0", "BlockTableRecord Name=*Paper_Space0",
                                         "Layout LayoutName=Sheet2 BlockTableRecord=*Paper_Space0", "BlockReference Handle=100 BlockTableRecord=DOOR Normal=0,0,-1"))
        ' The only reference sits in *Paper_Space0, the block of layout Sheet2. Without
        ' ScanLayouts it keeps normal -Z.
        d.Run("BlockNormalToPositiveZ")
        Assert.Equal(-1.0, Obj(Of BlockReference)(d, &H100).Normal.Z, 9)
        ' With ScanLayouts=True, again from the fixture, the paper-space reference is turned up.
        d.Run("BlockNormalToPositiveZ ScanLayouts=True")
        Assert.Equal(1.0, Obj(Of BlockReference)(d, &H100).Normal.Z, 9)
    End Sub

    <Fact> Public Sub DOORReplace_PutsTheNewDoorInTurnedAndFlippedWithSizesAndNumber_OnTheOldLayerWhenNoneIsNamed()
        ' T_OLD at 10,0 (100, NR A1) and mirrored at 20,0 turned 0.5 (102, NR A2); T_NEW starts at width 800.
        Dim d As New Drawing(String.Join(Lf, "LayerTableRecord Name=OLDL", "BlockTableRecord Name=T_OLD Dynamic=True", "AttributeDefinition Tag=NR",
            "BlockTableRecord Name=T_NEW Dynamic=True DynamicProperties=""Lichte Breite=800;Abstand=0;Links-Rechts=0""", "AttributeDefinition Tag=NR Position=1,0,0",
            "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=T_OLD Position=10,0,0 Layer=OLDL DynamicProperties=""Lichte Breite=1010;Abstand=5""", "AttributeReference Tag=NR TextString=A1",
            "BlockReference Handle=102 BlockTableRecord=T_OLD Position=20,0,0 ScaleFactors=-1,1,1 Rotation=0.5 DynamicProperties=""Lichte Breite=900;Abstand=3""", "AttributeReference Tag=NR TextString=A2"))
        ' 100 is plain at 10,0 on OLDL. 102 is mirrored (X scale -1), turned 0.5 and on layer 0.
        ' Attributes=NR|NR carries NR to NR.
        Assert.Contains("T_OLD - 2 Blöcke ersetzt.", d.Run("DORTATIX_DOORReplace OldBlockName=T_OLD OldLayerName=* NewBlockName=T_NEW Attributes=NR|NR"))
        Dim refs = d.Entities().OfType(Of BlockReference).ToList()
        Assert.Equal({"T_NEW", "T_NEW"}, refs.Select(Function(r) r.Name))
        ' Without NewLayer, each new door takes the old reference's layer.
        Assert.Equal({"OLDL", "0"}, refs.Select(Function(r) r.Layer))
        ' The plain door gets π/2 and the mirrored one 0.5 + 3π/2.
        Assert.Equal({Math.PI / 2, 0.5 + 3 * Math.PI / 2}, refs.Select(Function(r) r.Rotation))
        ' Lichte Breite and Abstand come from the old reference. Links-Rechts keeps T_NEW's 0 for
        ' the plain door and becomes 1 for the mirrored one.
        Assert.Equal({"Lichte Breite=1010;Abstand=5;Links-Rechts=0", "Lichte Breite=900;Abstand=3;Links-Rechts=1"}, refs.Select(Function(r) String.Join(";", r.DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).Select(Function(p) p.PropertyName & "=" & p.Value.ToString()))))
        Assert.Equal({"A1", "A2"}, refs.Select(Function(r) d.Open(Of AttributeReference)(r.AttributeCollection(0)).TextString))
        ' NewLayer=DOORS puts every replacement on that layer.
        d.Run("DORTATIX_DOORReplace OldBlockName=T_OLD OldLayerName=* NewBlockName=T_NEW NewLayer=DOORS")
        Assert.All(d.Entities().OfType(Of BlockReference), Sub(r) Assert.Equal("DOORS", r.Layer))
    End Sub

    <Fact> Public Sub TORTERIOTemplate_IsRefusedByTheLicenceCheck()
        ' This job is also stopped by the licence check.
        Dim out = New Drawing(Doors).Run("AcScriptObjects__TORTERIOTemplate")
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", out)
        Assert.Contains("Result: False", out)
    End Sub

    <Fact> Public Sub BlRepl_ReplacesEachDoorWithTheTemplatesDoor2_CarryingNrToNo_CountingOnlyTheReplaced()
        ' A second DOOR (103) has no NR, so MustHaveAttribute=NR leaves it; DOOR2 is only in the template.
        Dim d As New Drawing(Doors.Replace("Layer=DOORS", "Layer=DOORS Rotation=0.5 ScaleFactors=2,2,2") & Lf & "BlockReference Handle=103 BlockTableRecord=DOOR Position=20,0,0",
                             String.Join(Lf, "BlockTableRecord Name=DOOR2", "AttributeDefinition Tag=NO Position=1,0,0"))
        ' MustHaveAttribute=NR skips 103, which has no attributes, so one replacement is counted.
        ' NR's value goes to DOOR2's NO.
        Assert.Contains("DOOR - blocks replaced: 1", d.Run("BlRepl OldBlockName=DOOR OldLayerName=* NewBlockName=DOOR2 Attributes=NR|NO MustHaveAttribute=NR"))
        Dim r = d.Entities().OfType(Of BlockReference).Single(Function(x) x.Name = "DOOR2")
        ' The replacement keeps 100's layer, position, rotation and scale.
        Assert.Equal({"DOORS", "10", "0.5", "2"}, {r.Layer, r.Position.X.ToString(), r.Rotation.ToString(), r.ScaleFactors.X.ToString()})
        Assert.Equal("12", d.Open(Of AttributeReference)(r.AttributeCollection(0)).TextString)
        ' 103 stays a DOOR and is listed before the new DOOR2.
        Assert.Equal({"DOOR", "DOOR2"}, d.Entities().OfType(Of BlockReference).Select(Function(x) x.Name))
        ' Without OldBlockName the job reports that there is no valid filter.
        Assert.Contains("No (valid) filter", d.Run("BlRepl OldLayerName=* NewBlockName=DOOR2"))
    End Sub

    <Fact> Public Sub BlockInsert_PlacesTheBlockWhereTheJigIsAnswered_RotationAddedOnce_TextIntoNr()
        Dim d As New Drawing(Doors & Lf & "DBText Handle=104 TextString=T7")
        ' The jig answers are point 20,5, rotation 90 and scale 2, then handle 104 for the NR
        ' text.
        d.Run("CADBLOCK_BlockInsert BlockName=DOOR BlockInsertionTypeNew=True DestBlkLayer=NEWL RotationAddValue=10 AttValuesClear=True AttReq=False AttFromTextList=NR", "20,5" & Lf & "90" & Lf & "2" & Lf & "104" & Lf)
        Dim r = d.Entities().OfType(Of BlockReference).Last()
        Assert.Equal({"NEWL", "20", "5"}, {r.Layer, r.Position.X.ToString(), r.Position.Y.ToString()})
        ' 90° from the jig plus RotationAddValue 10 gives 100°, added once.
        Assert.Equal(100 * Math.PI / 180, r.Rotation, 9)
        ' The scale answer applies to Z as well.
        Assert.Equal(2.0, r.ScaleFactors.Z)
        Dim nr = d.Open(Of AttributeReference)(r.AttributeCollection(0))
        Assert.Equal("T7", nr.TextString)
        ' NR sits at 0,1 in the block. Scaled 2 it is 0,2, and turned 100° it lies (-2 cos 10°, -2
        ' sin 10°) from 20,5.
        Assert.True(nr.Position.IsEqualTo(New Point3d(20 - 2 * Math.Cos(10 * Math.PI / 180), 5 - 2 * Math.Sin(10 * Math.PI / 180), 0)))
        ' ATTREQ is 1 after the run, even though AttReq=False was given.
        Assert.Equal("1", Autodesk.AutoCAD.ApplicationServices.Application.GetSystemVariable("ATTREQ").ToString()) ' back as it was
        ' Cancelling at the point inserts nothing, so only the fixture's 100 remains.
        d.Run("CADBLOCK_BlockInsert BlockName=DOOR BlockInsertionTypeNew=True", "cancel" & Lf)
        Assert.Single(d.Entities().OfType(Of BlockReference))
        ' Without BlockInsertionTypeNew, the job writes an INSERT command line with the given
        ' scale.
        Assert.Contains("(command ""_INSERT""  ""DOOR""  ""_SCALE"" 2 )", d.Run("CADBLOCK_BlockInsert BlockName=DOOR Scale=2 ScaleRequest=False"))
    End Sub

    <Fact> Public Sub BlockInsert_Jig_TheRotationAndScaleNotRequestedAreTheGivenOnes()
        Dim d As New Drawing(Doors)
        ' Rotation and scale are not asked, so the given 45° plus 10 gives 55°, and the scale is
        ' 3; only the point is answered.
        d.Run("CADBLOCK_BlockInsert BlockName=DOOR BlockInsertionTypeNew=True RotationRequest=False Rotation=45 RotationAddValue=10 ScaleRequest=False Scale=3", "20,5" & Lf)
        Dim r = d.Entities().OfType(Of BlockReference).Last()
        Assert.Equal(55 * Math.PI / 180, r.Rotation, 9)
        Assert.Equal(3.0, r.ScaleFactors.X)
    End Sub

    <Fact> Public Sub BlockInsert_ADrawingFile_OrABlockOfTheSourceDrawing()
        Dim d As New Drawing(Doors)
        ' Drawing files are written as records in the fixture format: DOOR4.dwg holds a bare line,
        ' and lib.dwg holds a block DOOR5.
        File.WriteAllText(d.FilePath("DOOR4.dwg"), "Line EndPoint=4,0,0")
        File.WriteAllText(d.FilePath("lib.dwg"), "BlockTableRecord Name=DOOR5" & Lf & "Circle Radius=2")
        d.Run("CADBLOCK_BlockInsert BlockInsertionTypeNew=True BlockName=" & d.FilePath("DOOR4.dwg"), "1,1" & Lf & Lf & Lf)
        ' A file path as BlockName becomes a block named after the file, holding that file's
        ' model-space line.
        Assert.Equal(New Point3d(4, 0, 0), DirectCast(d.Entities("DOOR4").Single(), Line).EndPoint)
        Assert.Equal(New Point3d(1, 1, 0), d.Entities().OfType(Of BlockReference).Last().Position)
        ' With BlockSourceDwgFile, the named block DOOR5 is taken from lib.dwg.
        d.Run("CADBLOCK_BlockInsert BlockInsertionTypeNew=True BlockName=DOOR5 BlockSourceDwgFile=" & d.FilePath("lib.dwg"), "1,1" & Lf & Lf & Lf)
        Assert.Equal("DOOR5", d.Entities().OfType(Of BlockReference).Last().Name)
    End Sub

    <Fact> Public Sub BlockInsert_Jig_OnALockedLayer_FailsAndTheCurrentLayerGoesBack()
        Dim d As New Drawing("LayerTableRecord Name=LOCKED IsLocked=True" & Lf & Doors)
        ' The reference cannot go on the locked layer, so the job fails, and the current layer is
        ' set back to 0.
        Assert.Contains("Result: False", d.Run("CADBLOCK_BlockInsert BlockName=DOOR BlockInsertionTypeNew=True DestBlkLayer=LOCKED", "20,5" & Lf & Lf & Lf))
        Assert.Equal("0", d.Open(Of LayerTableRecord)(d.Saved.Clayer).Name)
    End Sub

    <Fact> Public Sub BlockExplodeLayer_PutsThePiecesInWorldCoordinatesOnTheReferencesLayer_NrAsText()
        Dim d As New Drawing(Doors)
        ' SetLayerFromBlk puts the pieces on the reference's layer DOORS, and ConvAttToText turns
        ' NR into a text.
        Assert.Contains("Blocks exploded: 1", d.Run("BlockExplodeLayer OldBlockName=DOOR OldLayerName=* SetLayerFromBlk=True ConvAttToText=True"))
        Dim ents = d.Entities()
        Assert.Empty(ents.OfType(Of BlockReference))
        Dim l = ents.OfType(Of Line).Single(Function(x) x.Layer = "DOORS")
        Assert.Equal({10.0, 11.0}, {l.StartPoint.X, l.EndPoint.X})
        Dim t = ents.OfType(Of DBText).Single()
        Assert.Equal({"12", "DOORS"}, {t.TextString, t.Layer})
        ' The text keeps the attribute's value 12 and its position 10,1.
        Assert.True(t.Position.IsEqualTo(New Point3d(10, 1, 0)))
    End Sub

End Class
