''' <summary>Attribute jobs II (move, copy, check, CSV, exchange) and the dynamic and double block jobs,
''' run through the start.</summary>
Public Class AttributeJobsIITests

    ''' <summary>
    ''' Fixture records and scripted answers are joined with this bare line feed, one record or
    ''' answer per line.
    ''' </summary>
    Private Shared ReadOnly Lf As String = vbLf
    ' DOOR references: 100 (NR 1, A alpha, B beta) and 101 (NR empty, A only) and 102 (NR 3) on 5,5; 103 (NR empty) on 20,5.
    Private Shared ReadOnly Doors As String = String.Join(Lf,
        "BlockTableRecord Name=DOOR", "AttributeDefinition Tag=NR", "Line StartPoint=0,0,0 EndPoint=1,0,0",
        "BlockTableRecord Name=*Model_Space",
        "BlockReference Handle=100 BlockTableRecord=DOOR Position=5,5,0",
        "AttributeReference Handle=110 Tag=NR TextString=1 Position=5,6,0", "AttributeReference Handle=111 Tag=A TextString=alpha Position=5,7,0",
        "AttributeReference Handle=112 Tag=B TextString=beta Position=5,8,0",
        "BlockReference Handle=101 BlockTableRecord=DOOR Position=5,5,0",
        "AttributeReference Handle=113 Tag=NR Position=5,6,0", "AttributeReference Handle=114 Tag=A TextString=a2 Position=5,7,0",
        "BlockReference Handle=102 BlockTableRecord=DOOR Position=5,5,0", "AttributeReference Handle=115 Tag=NR TextString=3 Position=5,6,0",
        "BlockReference Handle=103 BlockTableRecord=DOOR Position=20,5,0", "AttributeReference Handle=116 Tag=NR Position=20,6,0")

    ''' <summary>
    ''' Handle values of the block references left in the drawing, in the order Entities() yields
    ''' them; the erase tests compare whole arrays, so that order is part of each expectation.
    ''' </summary>
    Private Shared Function Refs(d As Drawing) As Long()
        Return d.Entities().OfType(Of BlockReference).Select(Function(r) r.Handle.Value).ToArray()
    End Function

    ''' <summary>
    ''' The lowercase source tag a still matches A. Reference 101 has no B, so it is named in the
    ''' output and keeps its a2. On 100 the value alpha leaves A empty and lands in B, overwriting
    ''' beta. The second run, with AttNewVisibility=True, is expected to start again from the
    ''' fixture's values (A alpha, B beta) and to end with the two values exchanged.
    ''' </summary>
    <Fact> Public Sub AttributeMoveValue_MovesOrSwapsTheValueAndNamesABlockWithoutBothTags()
        Dim d As New Drawing(Doors)
        Assert.Contains("Block-insertion does not have both Attributenames (Handle: &h101)", d.Run("AttributeMoveValue AttTagSource=a AttTagDestination=B"))
        Assert.Equal({"", "alpha", "a2"}, Texts(d, &H111, &H112, &H114))
        d.Run("AttributeMoveValue AttTagSource=A AttTagDestination=B AttNewVisibility=True")
        Assert.Equal({"beta", "alpha"}, Texts(d, &H111, &H112))
    End Sub

    <Fact> Public Sub AttributeMoveValue2_CopiesToTheBlockOnTheSamePointAndMarksADifferingValue()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=SRC", "Line StartPoint=0,0,0 EndPoint=2,0,0", "BlockTableRecord Name=DST", "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=SRC Position=5,5,0", "AttributeReference Tag=NR TextString=11 Position=5,5,0 Height=0.1", "AttributeReference Tag=ROOM TextString=K1 Position=5,5,0 Height=0.1",
            "BlockReference Handle=101 BlockTableRecord=DST Position=5,5,0", "AttributeReference Handle=110 Tag=NR", "AttributeReference Handle=111 Tag=ROOM TextString=K9",
            "BlockReference Handle=102 BlockTableRecord=DST Position=5,5.1,0", "AttributeReference Handle=112 Tag=NR"))
        ' The SRC reference and the DST reference 101 share the point 5,5. DST 102 lies 0.1 higher
        ' and stays empty, so only an exact point match counts. The empty NR on 101 takes 11, but
        ' ROOM already holds K9, which differs from K1 and without AttValOverwrite is kept.
        Assert.Contains("Result: True", d.Run("AttributeMoveValue2 BlkNameSourceFilter=SRC BlkNameDestFilter=DST AttValWarning=True"))
        Assert.Equal({"11", "K9", ""}, Texts(d, &H110, &H111, &H112))
        ' Only the differing ROOM value is marked: one circle on the shared point, radius 2 and
        ' colour index 10. The empty NR was filled without a mark.
        Dim mark = d.Entities().OfType(Of Circle).Single()
        Assert.Equal(New Point3d(5, 5, 0), mark.Center)
        Assert.Equal(2.0, mark.Radius)
        Assert.Equal(10, mark.Color.ColorIndex)
        ' With AttValOverwrite=True the differing K9 is replaced by the source's K1.
        d.Run("AttributeMoveValue2 BlkNameSourceFilter=SRC BlkNameDestFilter=DST AttValOverwrite=True")
        Assert.Equal("K1", Texts(d, &H111)(0))
    End Sub

    <Fact> Public Sub AttributeMoveValue_SettingsSavedAndLoadedAsTheHostDoesComeBackAsSet()
        ' Round trip through XmlSerializer for the object's runtime type: serialize to a string,
        ' then read it back. The result is typed Object, so the property reads below are
        ' late-bound.
        Dim Reload = Function(o As Object)
                         Dim x As New Xml.Serialization.XmlSerializer(o.GetType())
                         Dim sw As New StringWriter
                         x.Serialize(sw, o)
                         Return x.Deserialize(New StringReader(sw.ToString()))
                     End Function
        ' A True flag must still be True after the round trip.
        Assert.True(Reload(New TORTERIO.CBox.AcScriptObjects_AttributeMoveValue With {.AttNewVisibility = True}).AttNewVisibility)
        Dim m2 = Reload(New TORTERIO.CBox.AcScriptObjects_AttributeMoveValue2 With {.AttValOverwrite = True, .AttValWarning = True})
        Assert.True(m2.AttValOverwrite)
        Assert.True(m2.AttValWarning)
    End Sub

    <Fact> Public Sub BlDelEmptyAtt_ErasesTheBlocksWithAnEmptyAttributeAndNoneWithoutATag()
        Dim d As New Drawing(Doors)
        ' Only NR is checked. 101 and 103 have an empty NR and are erased; 100 and 102 stay, even
        ' though 102 has no A or B.
        Assert.Contains("Result: True", d.Run("BlDelEmptyAtt OldBlockName=DOOR OldLayerName=* AttributeToCheck=NR"))
        Assert.Equal({&H100L, &H102L}, Refs(d))
        ' Without AttributeToCheck the job refuses to run. Starting again from the fixture, all
        ' four references remain.
        Dim out = d.Run("BlDelEmptyAtt OldBlockName=DOOR OldLayerName=*")
        Assert.Contains("[Undefined] No attribute to check defined", out)
        Assert.Contains("Result: False", out)
        Assert.Equal(4, Refs(d).Length)
    End Sub

    <Fact> Public Sub AcadAttributeValuesFilledCheck_DrawsALineToEachBlockWithAnEmptyValue()
        Dim d As New Drawing(Doors)
        ' All four DOOR references are checked, and 101 and 103 lack an NR value.
        Dim out = d.Run("AcadAttributeValuesFilledCheck BlockNames=DOOR AttNames=NR ErrMarkerLayerName=ERR")
        Assert.Contains("Number of Blocks checked: 4", out)
        Assert.Contains("Number of Blocks with missing Att-Values: 2", out)
        Dim lines = d.Entities().OfType(Of Line).ToList()
        Assert.All(lines, Sub(l) Assert.Equal("ERR", l.Layer))
        ' There is one marker line per failing block, on layer ERR, ending at that block's
        ' insertion point: 101's at 5,5 and 103's at 20,5. Start points are not checked here.
        Assert.Equal({New Point3d(5, 5, 0), New Point3d(20, 5, 0)}, lines.Select(Function(l) l.EndPoint))
    End Sub

    <Fact> Public Sub FillAttsFromCSV_FillsTheBlocksOfMatchingRowsAndAddsTheTemplatesAttributes()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=RB", "BlockTableRecord Name=TPL", "AttributeDefinition Tag=AREA Position=2,-2,0 Height=0.5",
            "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=RB Position=10,10,0", "AttributeReference Tag=ID TextString=R2", "AttributeReference Handle=110 Tag=ROOM",
            "BlockReference Handle=101 BlockTableRecord=RB Position=20,10,0", "AttributeReference Tag=ID TextString=R9", "AttributeReference Handle=111 Tag=ROOM"))
        ' A header row plus two data rows. Only R2 matches a block ID (100); R1 has no block, and
        ' block 101's R9 has no row.
        File.WriteAllText(d.FilePath("rooms.csv"), "ID;ROOM;AREA" & Lf & "R1;Kitchen;12.5" & Lf & "R2;Bath;6" & Lf)
        Assert.Contains("Result: True", d.Run("FillAttsFromCSV SearchBlockname=RB Delimiter=; TemplateBlockname=TPL csvFile=" & d.FilePath("rooms.csv")))
        Assert.Equal({"Bath", ""}, Texts(d, &H110, &H111))
        ' AREA is not an attribute of RB. It comes from the template TPL's definition, placed at
        ' its offset 2,-2 from the insertion point 10,10, which gives 12,8, and it takes the row's
        ' value 6.
        Dim area = d.Open(Of BlockReference)(d.Saved.GetObjectId(False, New Handle(&H100), 0)).AttributeCollection.Cast(Of ObjectId).Select(Function(i) d.Open(Of AttributeReference)(i)).Single(Function(a) a.Tag = "AREA")
        Assert.Equal("6", area.TextString)
        Assert.Equal(New Point3d(12, 8, 0), area.Position)
        ' Filling neither adds nor erases a reference.
        Assert.Equal({&H100L, &H101L}, Refs(d))
        Assert.Contains("CSV Datei nicht gefunden(none.csv)", d.Run("FillAttsFromCSV csvFile=none.csv"))
        ' Rows shorter than the header: one without AREA, one without even the ID column.
        File.WriteAllText(d.FilePath("short.csv"), "ROOM;ID;AREA" & Lf & "Hall;R9" & Lf & "X" & Lf)
        ' CSVFileIDColumn=2 points at ID, the second header column, so counting starts at 1. Row
        ' Hall;R9 fills 101's ROOM. Row X has no ID column and is passed over without failing the
        ' run. 100's ROOM stays empty because R2 is not in this file.
        Assert.Contains("Result: True", d.Run("FillAttsFromCSV SearchBlockname=RB Delimiter=; CSVFileIDColumn=2 csvFile=" & d.FilePath("short.csv")))
        Assert.Equal({"", "Hall"}, Texts(d, &H110, &H111))
        ' Run twice, the generated attribute is filled again and not added a second time.
        File.WriteAllText(d.FilePath("gen.csv"), "ID;Room No." & Lf & "R2;B1" & Lf)
        Dim gen = "FillAttsFromCSV SearchBlockname=RB Delimiter=; GenerateAttsFromColumn=True GenerateAttsFromColumnLayer=CSV csvFile=" & d.FilePath("gen.csv")
        ' Two commands run in one Run. The header Room No. yields the tag ROOM_NO, and the second
        ' pass finds that tag already on the block.
        d.Run(gen & " " & gen)
        ' Exactly one ROOM_NO attribute is on 100, and it holds B1.
        Assert.Equal({"B1"}, Obj(Of BlockReference)(d, &H100).AttributeCollection.Cast(Of ObjectId).Select(Function(i) d.Open(Of AttributeReference)(i)).Where(Function(a) a.Tag = "ROOM_NO").Select(Function(a) a.TextString))
    End Sub

    <Fact> Public Sub ExchangeAttributeReference_SwapsThePositionsOfThePickedBlocksTags()
        Dim d As New Drawing(Doors)
        ' The picks are 103, then 100, and a blank line ends them. 103 has only NR, so tag A is
        ' reported missing there.
        Dim out = d.Run("CADBLOCKATT_ExchangeAttributeReference AttTag1=A AttTag2=B", "103" & Lf & "100" & Lf & Lf)
        Assert.Contains("Attname 1 does not exist", out)
        ' On 100, A and B trade positions (5,7 and 5,8) while their values stay with their tags.
        Assert.Equal(New Point3d(5, 8, 0), Obj(Of AttributeReference)(d, &H111).Position)
        Assert.Equal(New Point3d(5, 7, 0), Obj(Of AttributeReference)(d, &H112).Position)
        Assert.Equal({"alpha", "beta"}, Texts(d, &H111, &H112))
    End Sub

    <Fact> Public Sub DynBlockToStatic_MakesANamedStaticBlockPerStateAndCountsTheReferences()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=DOOR Dynamic=True", "Line StartPoint=0,0,0 EndPoint=1,0,0",
            "BlockTableRecord Name=*U1 DynamicBlock=DOOR", "Line StartPoint=0,0,0 EndPoint=0.9,0,0", "Line StartPoint=0,0,0 EndPoint=0,5,0 Visible=False",
            "BlockTableRecord Name=*U2 DynamicBlock=DOOR", "Line StartPoint=0,0,0 EndPoint=1.2,0,0",
            "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=*U1 DynamicProperties=Width=0.9;Origin=0,0,0",
            "AttributeReference Handle=110 Tag=W TextString=0.9 FieldCode=""%<\\AcObjProp Object(%<\\_ObjId 100>%).Parameter(3).UpdatedDistance>%""",
            "BlockReference Handle=101 BlockTableRecord=*U2 Position=5,0,0 DynamicProperties=Width=1.2;Origin=0,0,0",
            "BlockReference Handle=102 BlockTableRecord=*U1 Position=10,0,0 DynamicProperties=Width=0.9;Origin=0,0,0"))
        ' *U1 and *U2 are anonymous states of the dynamic DOOR. 100 and 102 use *U1 (Width 0.9)
        ' and 101 uses *U2 (Width 1.2); all three are converted.
        Assert.Contains("Blocks converted: 3", d.Run("DynBlockToStatic BlockName=DOOR"))
        Dim names = {&H100, &H101, &H102}.Select(Function(h) Obj(Of BlockReference)(d, h)).Select(Function(r) r.Name).ToArray()
        ' The static name joins the block name, the Width property and its value. Origin does not
        ' appear, and both *U1 references share one block.
        Assert.Equal({"DOOR__$$Width_$_0.9", "DOOR__$$Width_$_1.2", "DOOR__$$Width_$_0.9"}, names)
        Assert.False(Obj(Of BlockReference)(d, &H100).IsDynamicBlock)
        ' The static block holds only *U1's visible line, ending at 0.9,0,0; the hidden line up to
        ' 0,5 is left out.
        Assert.Equal({New Point3d(0.9, 0, 0)}, d.Entities("DOOR__$$Width_$_0.9").OfType(Of Line).Select(Function(l) l.EndPoint))
        ' The field on attribute 110, which points at reference 100, is replaced by its plain
        ' value 0.9.
        Assert.Equal("0.9", Obj(Of AttributeReference)(d, &H110).getTextWithFieldCodes())
    End Sub

    <Fact> Public Sub DelDoubleBlks_KeepsOneBlockOfEachPoint()
        Dim d As New Drawing(Doors)
        ' 100, 101 and 102 all sit on 5,5. The first, 100, is kept and the other two are erased;
        ' 103 at 20,5 is alone on its point.
        Assert.Contains("Blocks erased: 2", d.Run("DelDoubleBlks BlockName=DOOR LayerName=*"))
        Assert.Equal({&H100L, &H103L}, Refs(d))
    End Sub

    <Fact> Public Sub BlockNameAndLayerLists_TakeSemicolonsAsSeparators()
        Dim d As New Drawing(Doors)
        ' WIN and layer X match nothing in the fixture, so these lists give the same counts as
        ' DOOR and layer 0 alone.
        Assert.Contains("Blocks erased: 2", d.Run("DelDoubleBlks BlockName=WIN;DOOR LayerName=X;0"))
        d.Run("AttributeMoveValue BlkNameFilter=WIN;DOOR AttTagSource=A AttTagDestination=B")
        ' The result matches the first AttributeMoveValue run.
        Assert.Equal({"", "alpha"}, Texts(d, &H111, &H112))
    End Sub

End Class
