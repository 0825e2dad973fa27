''' <summary>The customers' jobs (workplace, furniture and locker blocks; room and door IDs), run
''' through the start on drawings with the layer, block and tag names the code looks for.</summary>
Public Class CustomerJobsTests

    Private Shared ReadOnly Lf As String = vbLf

    ''' <summary>The text of each attribute of the reference, by tag.</summary>
    Private Shared Function Atts(d As Drawing, ref As BlockReference) As Dictionary(Of String, String)
        ' Maps each attribute of the reference to its text by tag, opening every attribute in the
        ' saved drawing; ToDictionary throws if two attributes share a tag.
        Return ref.AttributeCollection.Cast(Of ObjectId).Select(Function(i) d.Open(Of AttributeReference)(i)).ToDictionary(Function(a) a.Tag, Function(a) a.TextString)
    End Function

    ''' <summary>
    ''' Compares with IsEqualTo's default tolerance rather than exact equality, so positions
    ''' computed through rotations by π/2 still match; the actual point is shown on failure.
    ''' </summary>
    Private Shared Sub AssertAt(expected As Point3d, actual As Point3d)
        Assert.True(actual.IsEqualTo(expected), actual.ToString())
    End Sub

    ' Rooms 100 (1_2_3), 103 (12_4_7) and door labels 106 (room ID set) and 10B (only the manual room ID).
    Private Shared Function Rooms(Optional extra As String = "") As String
        ' The rooms sit on P_HB_RA_EINF_B and the door labels on P_HB_OT_LABL_B. The extra text,
        ' empty by default, is appended as further lines, so tests can add references whose
        ' handles follow 10F.
        Return String.Join(Lf,
            "BlockTableRecord Name=HB_RA_RAUMBLOCK", "AttributeDefinition Tag=RAUM_ID", "AttributeDefinition Tag=TUERSCHILDNUMMER",
            "BlockTableRecord Name=HB_OT_D_LABEL_N", "AttributeDefinition Tag=TUER_ID",
            "LayerTableRecord Name=P_HB_RA_EINF_B", "LayerTableRecord Name=P_HB_OT_LABL_B",
            "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=HB_RA_RAUMBLOCK Layer=P_HB_RA_EINF_B",
            "AttributeReference Handle=101 Tag=RAUM_ID TextString=1_2_3", "AttributeReference Handle=102 Tag=TUERSCHILDNUMMER",
            "BlockReference Handle=103 BlockTableRecord=HB_RA_RAUMBLOCK Layer=P_HB_RA_EINF_B",
            "AttributeReference Handle=104 Tag=RAUM_ID TextString=12_4_7", "AttributeReference Handle=105 Tag=TUERSCHILDNUMMER",
            "BlockReference Handle=106 BlockTableRecord=HB_OT_D_LABEL_N Layer=P_HB_OT_LABL_B",
            "AttributeReference Handle=107 Tag=TUER_ID TextString=5", "AttributeReference Handle=108 Tag=ZUS_1",
            "AttributeReference Handle=109 Tag=RA_RAUM_ID TextString=000PRILAVEX-001-002-000-003", "AttributeReference Handle=10A Tag=RA_RAUM_ID_MANUELL TextString=M-9",
            "BlockReference Handle=10B BlockTableRecord=HB_OT_D_LABEL_N Layer=P_HB_OT_LABL_B",
            "AttributeReference Handle=10C Tag=TUER_ID TextString=8", "AttributeReference Handle=10D Tag=ZUS_1",
            "AttributeReference Handle=10E Tag=RA_RAUM_ID TextString="" """, "AttributeReference Handle=10F Tag=RA_RAUM_ID_MANUELL TextString=M-9",
            extra)
    End Function

    ''' <summary>
    ''' Each room ID a_b_c is rewritten with three-digit parts and a 000 group before the last:
    ''' 12_4_7 becomes 000PRILAVEX-012-004-000-007, and the old ID goes into TUERSCHILDNUMMER.
    ''' TUER_ID gets the RA_RAUM_ID as prefix, or RA_RAUM_ID_MANUELL when RA_RAUM_ID is a single
    ''' space as in 10E. The bare door number goes into ZUS_1.
    ''' </summary>
    <Fact> Public Sub DRALAZO_Tools_RewritesTheRoomIdsAndPrefixesTheDoorIds()
        Dim d As New Drawing(Rooms())
        Assert.Contains("Result: True", d.Run("DRALAZO_Tools"))
        Assert.Equal({"000PRILAVEX-001-002-000-003", "1_2_3", "000PRILAVEX-012-004-000-007", "12_4_7"}, Texts(d, &H101, &H102, &H104, &H105))
        Assert.Equal({"000PRILAVEX-001-002-000-003_5", "5", "M-9_8", "8"}, Texts(d, &H107, &H108, &H10C, &H10D))
    End Sub

    ''' <summary>
    ''' The extra room 1234_5_67_8 has four parts. The result 000PRILAVEX-234-005-000-067 keeps the
    ''' last three characters of 1234, pads 5 and 67, and ignores the fourth part.
    ''' </summary>
    <Fact> Public Sub DRALAZO_Tools_IdRules_LastThreeCharactersOfEachPart_ConvertedIdsStay_AFilledNumberStopsTheRooms()
        Dim d As New Drawing(Rooms(String.Join(Lf, "BlockReference Handle=110 BlockTableRecord=HB_RA_RAUMBLOCK Layer=P_HB_RA_EINF_B",
            "AttributeReference Handle=111 Tag=RAUM_ID TextString=1234_5_67_8", "AttributeReference Handle=112 Tag=TUERSCHILDNUMMER")))
        d.Run("DRALAZO_Tools")
        Assert.Equal("000PRILAVEX-234-005-000-067", Texts(d, &H111)(0))
        ' A second run finds nothing left in the underscore form.
        File.Copy(d.FilePath("out.dwg"), d.FilePath("in.dwg"), True)
        Assert.Contains("Result: True", d.Run("DRALAZO_Tools"))
        ' Converted IDs stay as they are, and door 107 does not get its prefix a second time.
        Assert.Equal({"000PRILAVEX-001-002-000-003", "1_2_3", "000PRILAVEX-001-002-000-003_5", "5"}, Texts(d, &H101, &H102, &H107, &H108))
        ' A room whose TUERSCHILDNUMMER is filled stops the rooms with the message; the doors go on.
        d = New Drawing(Rooms().Replace("Handle=102 Tag=TUERSCHILDNUMMER", "Handle=102 Tag=TUERSCHILDNUMMER TextString=17"))
        Dim out = d.Run("DRALAZO_Tools")
        Assert.Contains("[msgbox] Tuerschildnummer schon ausgefüllt(17)", out)
        Assert.Contains("Result: True", out)
        Assert.Equal({"1_2_3", "12_4_7", "000PRILAVEX-001-002-000-003_5"}, Texts(d, &H101, &H104, &H107))
    End Sub

    ''' <summary>
    ''' 12_4 has only two parts. The run ends with Result: False and nothing is written back: 101
    ''' keeps 1_2_3, 102 stays empty and 107 stays 5.
    ''' </summary>
    <Fact> Public Sub DRALAZO_Tools_AnIdOfFewerThanThreePartsFailsTheRunAndChangesNothing()
        Dim d As New Drawing(Rooms().Replace("TextString=12_4_7", "TextString=12_4"))
        Dim out = d.Run("DRALAZO_Tools")
        Assert.Contains("Error in Cboc-function-executre.", out)
        Assert.Contains("Result: False", out)
        Assert.Equal({"1_2_3", "", "12_4", "5"}, Texts(d, &H101, &H102, &H104, &H107))
    End Sub

    ''' <summary>
    ''' The label nested in RAUM at 10,0 is turned 0.5 and is copied through RAUM's reference at
    ''' 100,50, which is turned π/2. Rotating 10,0 a quarter turn gives 0,10; adding 100,50 gives
    ''' 100,60, and the rotations add to 0.5+π/2. The second nested label, not on P_HB_OT_LABL_B,
    ''' gives no copy.
    ''' </summary>
    <Fact> Public Sub DRALAZO_TuerBlkinBlk_CopiesTheNestedDoorLabelToItsWorldPositionWithItsAttributes()
        Dim d As New Drawing(String.Join(Lf,
            "LayerTableRecord Name=P_HB_OT_LABL_B",
            "BlockTableRecord Name=HB_OT_D_LABEL_N", "Line StartPoint=0,0,0 EndPoint=2,0,0", "AttributeDefinition Tag=TUER_ID",
            "BlockTableRecord Name=RAUM", "Line StartPoint=0,0,0 EndPoint=30,0,0",
            "BlockReference BlockTableRecord=HB_OT_D_LABEL_N Position=10,0,0 Rotation=0.5 Layer=P_HB_OT_LABL_B",
            "AttributeReference Tag=TUER_ID TextString=T1 Position=11,2,0",
            "BlockReference BlockTableRecord=HB_OT_D_LABEL_N Position=20,0,0",
            "AttributeReference Tag=TUER_ID TextString=T2 Position=20,0,0",
            "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=RAUM Position=100,50,0 Rotation=1.5707963267948966",
            "LayerTableRecord Name=LOCKED IsLocked=True", "Line Handle=101 StartPoint=0,0,0 EndPoint=1,1,0 Layer=LOCKED"))
        ' A line on a locked layer in model space is only read.
        Assert.Contains("Result: True", d.Run("DRALAZO_TuerBlkinBlk"))
        Dim copies = d.Entities().OfType(Of BlockReference).Where(Function(r) r.Name = "HB_OT_D_LABEL_N").ToList()
        Assert.Single(copies)
        Assert.Equal("P_HB_OT_LABL_B", copies(0).Layer)
        AssertAt(New Point3d(100, 60, 0), copies(0).Position)
        Assert.Equal(0.5 + Math.PI / 2, copies(0).Rotation, 9)
        ' The attribute at 11,2 is carried the same way: rotated to -2,11, moved to 98,61, and it
        ' keeps the text T1.
        Dim att = d.Open(Of AttributeReference)(copies(0).AttributeCollection(0))
        Assert.Equal("T1", att.TextString)
        AssertAt(New Point3d(98, 61, 0), att.Position)
        ' The label inside the block stays where it was.
        Assert.Equal(2, d.Entities("RAUM").OfType(Of BlockReference).Count)
    End Sub

    ''' <summary>
    ''' Each workplace reference on AP becomes an IA_MO_ARBPL block at its definition's circle in
    ''' world coordinates, turned by the definition text's rotation plus the reference's. For 100,
    ''' circle 5,0 turned π/2 and moved by 100,100 gives 100,105 and 0.5+π/2. For 103, circle 0,5
    ''' gives 200,5 and rotation 0.
    ''' </summary>
    <Fact> Public Sub VELDALIX_Tools_InsertsTheWorkplaceBlockAtEachCircleTurnedAsTheText()
        Dim d As New Drawing(String.Join(Lf,
            "LayerTableRecord Name=AP",
            "BlockTableRecord Name=Arbeitsplatz1", "Circle Center=5,0,0 Radius=1", "DBText TextString=A12 Rotation=0.5", "AttributeDefinition Tag=ARBPLNR Position=0,3,0",
            "BlockTableRecord Name=Arbeitsplatz2", "Circle Center=0,5,0 Radius=1", "DBText TextString=B7", "AttributeDefinition Tag=arbplnr Position=0,3,0",
            "BlockTableRecord Name=IA_MO_ARBPL", "AttributeDefinition Tag=Nummer", "AttributeDefinition Tag=ARBPLNR", "AttributeDefinition Tag=RAUM",
            "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=Arbeitsplatz1 Position=100,100,0 Rotation=1.5707963267948966 Layer=AP",
            "AttributeReference Tag=ARBPLNR TextString=A12", "AttributeReference Tag=RAUM TextString=R1",
            "BlockReference Handle=103 BlockTableRecord=Arbeitsplatz2 Position=200,0,0 Layer=AP",
            "AttributeReference Tag=arbplnr TextString=B7",
            "BlockReference Handle=105 BlockTableRecord=Arbeitsplatz2 Position=300,0,0"))
        Assert.Contains("Result: True", d.Run("VELDALIX_Tools"))
        Dim inserted = d.Entities().OfType(Of BlockReference).Where(Function(r) r.Name = "IA_MO_ARBPL").OrderBy(Function(r) r.Position.X).ToList()
        Assert.Equal(2, inserted.Count)
        ' The new blocks go on ARMOAP---B-------4--, a layer the drawing text does not define.
        Assert.All(inserted, Sub(r) Assert.Equal("ARMOAP---B-------4--", r.Layer))
        AssertAt(New Point3d(100, 105, 0), inserted(0).Position)
        Assert.Equal(0.5 + Math.PI / 2, inserted(0).Rotation, 9)
        ' Nummer and ARBPLNR both receive the workplace number, and RAUM is taken over from the
        ' replaced reference.
        Assert.Equal("A12|A12|R1", String.Join("|", {"Nummer", "ARBPLNR", "RAUM"}.Select(Function(t) Atts(d, inserted(0))(t))))
        AssertAt(New Point3d(200, 5, 0), inserted(1).Position)
        Assert.Equal(0.0, inserted(1).Rotation, 9)
        ' The lower-case arbplnr tag of 103 is still read, giving B7, and its missing RAUM leaves
        ' an empty text.
        Assert.Equal("B7|B7|", String.Join("|", {"Nummer", "ARBPLNR", "RAUM"}.Select(Function(t) Atts(d, inserted(1))(t))))
        ' The workplace blocks on AP are replaced; 105 (on layer 0) stays.
        Assert.Equal({&H105L}, d.Entities().OfType(Of BlockReference).Where(Function(r) r.Name <> "IA_MO_ARBPL").Select(Function(r) r.Handle.Value))
    End Sub

    ''' <summary>
    ''' Of the TISCH references on EINRICHTUNG, 100 with three attributes is erased and 110 with six
    ''' stays. 120 has no attributes but lies on another layer, and it stays too.
    ''' </summary>
    <Fact> Public Sub VELDALIX_Moebel_Rep_ErasesTheFurnitureBlocksWithAtMostFourAttributes()
        Dim d As New Drawing(String.Join(Lf,
            "LayerTableRecord Name=EINRICHTUNG", "BlockTableRecord Name=TISCH", "BlockTableRecord Name=*Model_Space",
            "BlockReference Handle=100 BlockTableRecord=TISCH Layer=EINRICHTUNG",
            String.Join(Lf, Enumerable.Range(1, 3).Select(Function(i) "AttributeReference Tag=A" & i)),
            "BlockReference Handle=110 BlockTableRecord=TISCH Layer=EINRICHTUNG",
            String.Join(Lf, Enumerable.Range(1, 6).Select(Function(i) "AttributeReference Tag=A" & i)),
            "BlockReference Handle=120 BlockTableRecord=TISCH"))
        Assert.Contains("Result: True", d.Run("VELDALIX_Moebel_Rep"))
        ' The array comparison also checks order: what remains in model space is 110 followed by
        ' 120.
        Assert.Equal({&H110L, &H120L}, d.Entities().Select(Function(e) e.Handle.Value).ToArray())
    End Sub

    ' Locker 100 (A side filled, B side empty), turned 0.5 plus the dynamic 90°; locker 110 has no B-FACHNR tag.
    Private Shared ReadOnly Lockers As String = String.Join(Lf,
        "LayerTableRecord Name=Locker", "BlockTableRecord Name=LOCKER Dynamic=True", "Line StartPoint=0,0,0 EndPoint=4,0,0",
        "BlockTableRecord Name=LOCKER_A", "AttributeDefinition Tag=FACHNR", "AttributeDefinition Tag=MC", "AttributeDefinition Tag=SC", "AttributeDefinition Tag=AVASYS_ID",
        "BlockTableRecord Name=LOCKER_B", "AttributeDefinition Tag=FACHNR",
        "BlockTableRecord Name=*Model_Space",
        "BlockReference Handle=100 BlockTableRecord=LOCKER Position=50,50,0 Rotation=0.5 Layer=Locker DynamicProperties=""Locker drehen=1.5707963267948966""",
        "AttributeReference Tag=A-FACHNR TextString=A07 Justify=MiddleCenter AlignmentPoint=52,51,0", "AttributeReference Tag=B-FACHNR",
        "AttributeReference Tag=AVASYS_MC TextString=12", "AttributeReference Tag=AVASYS_SC TextString=3",
        "BlockReference Handle=110 BlockTableRecord=LOCKER Position=80,50,0 Layer=Locker DynamicProperties=""Locker drehen=0""",
        "AttributeReference Tag=A-FACHNR TextString=A08 Justify=MiddleCenter AlignmentPoint=82,51,0",
        "AttributeReference Tag=AVASYS_MC TextString=12", "AttributeReference Tag=AVASYS_SC TextString=4")

    ''' <summary>
    ''' A LOCKER_A block is added on Locker_Exp for each filled A-FACHNR, placed at that attribute's
    ''' alignment point 52,51. It is turned by the reference's rotation plus its Locker drehen
    ''' value, 0.5+π/2. The empty B-FACHNR of 100 adds nothing, and 110, which has no B-FACHNR,
    ''' still gets its A block.
    ''' </summary>
    <Fact> Public Sub VELDALIX_LockerExpl_AddsABlockForEachFilledCompartment()
        Dim d As New Drawing(Lockers)
        Assert.Contains("Result: True", d.Run("VELDALIX_LockerExpl"))
        Dim added = d.Entities().OfType(Of BlockReference).Where(Function(r) r.Name.StartsWith("LOCKER_")).OrderBy(Function(r) r.Position.X).ToList()
        Assert.Equal({"LOCKER_A", "LOCKER_A"}, added.Select(Function(r) r.Name).ToArray())
        Assert.All(added, Sub(r) Assert.Equal("Locker_Exp", r.Layer))
        AssertAt(New Point3d(52, 51, 0), added(0).Position)
        Assert.Equal(0.5 + Math.PI / 2, added(0).Rotation, 9)
        ' FACHNR takes the compartment number and MC and SC take AVASYS_MC and AVASYS_SC.
        ' AVASYS_ID joins them as MC/SC/FACHNR, so 110 gives 12/4/A08.
        Assert.Equal("A07|12|3|12/3/A07", String.Join("|", {"FACHNR", "MC", "SC", "AVASYS_ID"}.Select(Function(t) Atts(d, added(0))(t))))
        Assert.Equal("12/4/A08", Atts(d, added(1))("AVASYS_ID"))
    End Sub

End Class
