''' <summary>Attribute jobs I (add, remove, rename, count, fill, text to attribute), run through the start.</summary>
Public Class AttributeJobsITests

    ''' <summary>
    ''' Records and scripted answers are joined with a bare line feed.
    ''' </summary>
    Private Shared ReadOnly Lf As String = vbLf
    ' DOOR (lines spanning 4,2..6,4; ATTDEFs NR, NOTE, ROOM, LABEL) at 10,10 (100), on LOCKED at 20,10 (101), at 30,10 scaled 2 (102); WIN at 40,10 (103);
    ' a text (200), an MText (201) and an ATTDEF (202) in model space.
    Private Shared ReadOnly Doors As String = String.Join(Lf,
        "LayerTableRecord Name=LOCKED IsLocked=True",
        "BlockTableRecord Name=DOOR", "Line StartPoint=4,2,0 EndPoint=6,2,0", "Line StartPoint=6,2,0 EndPoint=6,4,0",
        "AttributeDefinition Handle=90 Tag=NR", "AttributeDefinition Handle=91 Tag=NOTE", "AttributeDefinition Handle=92 Tag=ROOM", "AttributeDefinition Handle=93 Tag=LABEL",
        "BlockTableRecord Name=WIN", "Line StartPoint=0,0,0 EndPoint=1,0,0",
        "BlockTableRecord Name=*Model_Space",
        "BlockReference Handle=100 BlockTableRecord=DOOR Position=10,10,0",
        "AttributeReference Handle=110 Tag=NR", "AttributeReference Handle=111 Tag=NOTE TextString=n1", "AttributeReference Handle=112 Tag=ROOM TextString=R1", "AttributeReference Handle=113 Tag=LABEL",
        "BlockReference Handle=101 BlockTableRecord=DOOR Position=20,10,0 Layer=LOCKED",
        "AttributeReference Handle=120 Tag=NR TextString=7 Layer=LOCKED", "AttributeReference Handle=121 Tag=NOTE Layer=LOCKED", "AttributeReference Handle=122 Tag=ROOM TextString=R2 Layer=LOCKED", "AttributeReference Handle=123 Tag=LABEL TextString=old Layer=LOCKED",
        "BlockReference Handle=102 BlockTableRecord=DOOR Position=30,10,0 ScaleFactors=2,2,1",
        "AttributeReference Handle=130 Tag=NR", "AttributeReference Handle=131 Tag=NOTE", "AttributeReference Handle=132 Tag=ROOM TextString=R3", "AttributeReference Handle=133 Tag=LABEL",
        "BlockReference Handle=103 BlockTableRecord=WIN Position=40,10,0",
        "DBText Handle=200 TextString=""Room 12""", "MText Handle=201 Contents=Memo", "AttributeDefinition Handle=202 Tag=SRC TextString=default")

    ''' <summary>
    ''' Tags of one reference's attributes in AttributeCollection order, so appended attributes show
    ''' up last.
    ''' </summary>
    Private Shared Function Tags(d As Drawing, handle As Long) As String()
        Return Obj(Of BlockReference)(d, handle).AttributeCollection.Cast(Of ObjectId).Select(Function(i) d.Open(Of AttributeReference)(i).Tag).ToArray()
    End Function

    ''' <summary>
    ''' Tags of the attribute definitions inside the named block, in the block's entity order.
    ''' </summary>
    Private Shared Function DefTags(d As Drawing, block As String) As String()
        Return d.Entities(block).OfType(Of AttributeDefinition).Select(Function(a) a.Tag).ToArray()
    End Function

    ''' <summary>
    ''' Drops every " Layer=LOCKED" setting, so 101 and its attributes sit on layer 0. The LOCKED
    ''' layer record itself still exists and stays locked, because its line carries Name=LOCKED and
    ''' not that text.
    ''' </summary>
    Private Shared Function Unlocked() As String
        Return Doors.Replace(" Layer=LOCKED", "")
    End Function

    <Fact> Public Sub AddAttributes_AddsTheTagAtTheOffsetPointToEachReferenceAndTheDefinition()
        Dim d As New Drawing(Unlocked())
        ' With AttAlignment=LL the attribute is placed by its alignment point, OffsetX=1 from each
        ' reference's insertion point.
        Assert.Contains("Result: True", d.Run("AddAttributes SearchBlkName=DOOR SearchLayerName=* AttTag=NO AttText=1 OffsetX=1 AttLayer=ANNO AttAlignment=LL"))
        Dim added = Obj(Of BlockReference)(d, &H102).AttributeCollection.Cast(Of ObjectId).Select(Function(i) d.Open(Of AttributeReference)(i)).Last()
        Assert.Equal({"NO", "1", "ANNO"}, {added.Tag, added.TextString, added.Layer})
        ' 102 is at 30,10 and scaled 2, yet its point is 31,10, so the offset is not multiplied by
        ' the scale; the new attribute's height there is 2.0.
        Assert.Equal(New Point3d(31, 10, 0), added.AlignmentPoint)
        Assert.Equal(2.0, added.Height)
        ' The definition gets NO appended after its four definitions, and reference 100 gets it
        ' last. The WIN reference 103 gets nothing.
        Assert.Equal({"NR", "NOTE", "ROOM", "LABEL", "NO"}, DefTags(d, "DOOR"))
        Assert.Equal("NO", Tags(d, &H100).Last())
        Assert.Empty(Tags(d, &H103))
        ' Without AttTag the job is cancelled.
        Assert.Contains("No name for attribute defined, function cancelled.", d.Run("AddAttributes SearchBlkName=DOOR SearchLayerName=* AttLayer=ANNO"))
    End Sub

    <Fact> Public Sub AddAttributes_TheCentreIsThatOfTheBlockGeometryAlone_TheExplodedPiecesAreGone()
        Dim d As New Drawing(Unlocked())
        ' UseCenterpoint=True with Add2BlockDef=False. The point is the centre of DOOR's lines,
        ' which span 4,2..6,4, so it is 5,3 in block coordinates.
        d.Run("AddAttributes SearchBlkName=DOOR SearchLayerName=* AttTag=NR2 AttLayer=0 UseCenterpoint=True Add2BlockDef=False")
        ' Index 4 is the fifth attribute, the one added after NR, NOTE, ROOM and LABEL.
        Dim centre = Function(h As Long) d.Open(Of AttributeReference)(Obj(Of BlockReference)(d, h).AttributeCollection(4)).AlignmentPoint
        ' Unscaled at 10,10: 10+5 and 10+3 give 15,13. Scaled 2 at 30,10: 30+2·5 and 10+2·3 give
        ' 40,16. The attribute definitions do not shift this centre.
        Assert.Equal(New Point3d(15, 13, 0), centre(&H100))
        Assert.Equal(New Point3d(40, 16, 0), centre(&H102))
        ' There are still four references and no loose lines, so no exploded piece is left behind.
        Assert.Equal(4, d.Entities().OfType(Of BlockReference).Count)
        Assert.Empty(d.Entities().OfType(Of Line))
    End Sub

    ' GATE: a dynamic definition with NR and OLD; its state *U1 (the same attributes) at 50,10 (104).
    Private Shared ReadOnly Gate As String = String.Join(Lf,
        "BlockTableRecord Name=GATE Dynamic=True", "Line StartPoint=0,0,0 EndPoint=2,0,0", "AttributeDefinition Tag=NR", "AttributeDefinition Tag=OLD",
        "BlockTableRecord Name=*U1 DynamicBlock=GATE", "Line StartPoint=0,0,0 EndPoint=3,0,0", "AttributeDefinition Tag=NR", "AttributeDefinition Tag=OLD",
        "BlockTableRecord Name=*Model_Space", "BlockReference Handle=104 BlockTableRecord=*U1 Position=50,10,0 DynamicProperties=""Width=3""",
        "AttributeReference Handle=140 Tag=NR", "AttributeReference Handle=141 Tag=OLD")

    <Fact> Public Sub AddAttributes_ADefinitionWithAPieceOnALockedLayer_AndTheDynamicDefinitionGetTheTag()
        ' Appends a line on the still locked LOCKED layer to the DOOR definition; the definition
        ' must still receive NO.
        Dim d As New Drawing(Unlocked() & Lf & "BlockTableRecord Name=DOOR" & Lf & "Line StartPoint=4,4,0 EndPoint=6,4,0 Layer=LOCKED")
        Assert.Contains("Result: True", d.Run("AddAttributes SearchBlkName=DOOR SearchLayerName=* AttTag=NO AttLayer=0"))
        Assert.Equal({"NR", "NOTE", "ROOM", "LABEL", "NO"}, DefTags(d, "DOOR"))
        d = New Drawing(Gate)
        ' The only GATE reference points at the state *U1, yet the dynamic definition GATE itself
        ' gets NO.
        Assert.Contains("Result: True", d.Run("AddAttributes SearchBlkName=GATE SearchLayerName=* AttTag=NO AttLayer=0"))
        Assert.Equal({"NR", "OLD", "NO"}, DefTags(d, "GATE"))
    End Sub

    <Fact> Public Sub Txt2Att_CopiesTextsIntoPickedAttributesUntilCancel_AnAttDefGivesItsTag()
        Dim d As New Drawing(Unlocked())
        ' Answers are handles picked in turn. Text 200 goes into attribute 110; then comes the
        ' definition 202, whose tag SRC (not its default value) goes into 130; cancel stops the
        ' loop. With TextRemove=True no DBText other than attribute references is left, and the
        ' Where excludes those because they are texts too.
        Dim out = d.Run("txt2Att TextRemove=True", "200" & Lf & "110" & Lf & "202" & Lf & Lf & "130" & Lf & "cancel")
        Assert.Contains("Attribut selektieren: ", out)
        Assert.Equal({"Room 12", "SRC"}, Texts(d, &H110, &H130))
        Assert.Empty(d.Entities().OfType(Of DBText).Where(Function(t) Not TypeOf t Is AttributeReference))
        ' With DestAtt=label the picked reference's LABEL takes the text. The MText 201 goes into
        ' 102's LABEL 133, while 100's LABEL 113 stays empty.
        d.Run("txt2Att DestAtt=label", "201" & Lf & "102" & Lf & "100>200" & Lf & "103" & Lf)
        Assert.Equal({"Memo", ""}, Texts(d, &H133, &H113))
    End Sub

    <Fact> Public Sub RemoveAttributes_ErasesMatchingTagsAlsoOnLockedLayersWhichStayLocked()
        Dim d As New Drawing(Doors)
        ' The pattern n* matches NR and NOTE regardless of case.
        Assert.Contains("Result: True", d.Run("RemoveAttributes SearchBlkName=DOOR SearchLayerName=* AttTag=n*"))
        ' 101 lies on the locked layer and still loses both.
        Assert.Equal({"ROOM", "LABEL"}, Tags(d, &H101))
        Assert.Equal({"ROOM", "LABEL"}, DefTags(d, "DOOR"))
        ' After the job the layer is locked as before.
        Assert.True(d.Layer("LOCKED").IsLocked)
    End Sub

    <Fact> Public Sub RemoveAttributes_ADynamicBlockLosesTheTagInItsDefinition()
        Dim d As New Drawing(Gate)
        ' The reference uses the anonymous state *U1. OLD is removed from it and from the GATE
        ' definition.
        Assert.Contains("Result: True", d.Run("RemoveAttributes SearchBlkName=GATE SearchLayerName=* AttTag=OLD"))
        Assert.Equal({"NR"}, Tags(d, &H104))
        Assert.Equal({"NR"}, DefTags(d, "GATE"))
    End Sub

    <Fact> Public Sub RenameAttributes_RenamesTheTagInTheDefinitionAndEveryReference_EqualNamesAreRefused()
        Dim d As New Drawing(Unlocked())
        ' The old tag nr is matched without regard to case, in the definition and in every
        ' reference, 101 and 102 included.
        Assert.Contains("Result: True", d.Run("RenameAttributes SearchBlkName=DOOR AttTag_old=nr AttTag_New=NO"))
        Assert.Equal({"NO", "NOTE", "ROOM", "LABEL"}, DefTags(d, "DOOR"))
        Assert.Equal({"NO", "NO"}, {Tags(d, &H101)(0), Tags(d, &H102)(0)})
        ' NO and no count as equal, so this comparison ignores case.
        Assert.Contains("Attributename-OLD and -NEW can't be equal, function cancelled.", d.Run("RenameAttributes SearchBlkName=DOOR AttTag_old=NO AttTag_New=no"))
    End Sub

    <Fact> Public Sub RenameAttributesFromPrompt_TagsFromPrompts_EachAttributeKeepsItsOwnDefinitionsTag()
        ' The constant definition and the one without a usable prompt take no tag from the list of the others.
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=ROOMTAG",
            "AttributeDefinition Tag=* Prompt=Fix Constant=True", "AttributeDefinition Tag=* Prompt=Raumnummer", "AttributeDefinition Tag=* Prompt=""""", "AttributeDefinition Tag=* Prompt=Größe",
            "BlockTableRecord Name=*Model_Space", "BlockReference Handle=100 BlockTableRecord=ROOMTAG",
            "AttributeReference Handle=110 Tag=* TextString=101", "AttributeReference Handle=111 Tag=* TextString=x", "AttributeReference Handle=112 Tag=* TextString=20m2"))
        ' The prompts are Fix (constant), Raumnummer, an empty one and Größe.
        Assert.Contains("Result: True", d.Run("RenameAttributesFromPrompt"))
        ' Each * tag takes its prompt in upper case, with ö written OE and ß written SS. The empty
        ' prompt leaves *, and the constant definition becomes FIX.
        Assert.Equal({"FIX", "RAUMNUMMER", "*", "GROESSE"}, DefTags(d, "ROOMTAG"))
        ' The reference has attributes only for the three non-constant definitions. Each takes its
        ' own definition's new tag, and the one with the empty prompt stays *.
        Assert.Equal({"RAUMNUMMER", "*", "GROESSE"}, Tags(d, &H100))
        ' Renaming leaves the values untouched.
        Assert.Equal({"101", "x", "20m2"}, Texts(d, &H110, &H111, &H112))
    End Sub

    <Fact> Public Sub RenameAttributesFromPrompt_ATagTheBlockHasIsNotGivenAgain_ASpaceBecomesAnUnderscore()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=ROOMTAG",
            "AttributeDefinition Tag=NR Prompt=x", "AttributeDefinition Tag=* Prompt=Nr", "AttributeDefinition Tag=* Prompt=""Raum Nr""", "AttributeDefinition Tag=* Prompt=""Raum Nr""",
            "BlockTableRecord Name=*Model_Space", "BlockReference Handle=100 BlockTableRecord=ROOMTAG",
            "AttributeReference Tag=NR", "AttributeReference Tag=*", "AttributeReference Tag=*", "AttributeReference Tag=*"))
        ' NR already has a real tag and keeps it. Prompt Nr would give NR again, so that tag stays
        ' *. The first Raum Nr becomes RAUM_NR, and the second, a duplicate, stays *.
        Assert.Contains("Result: True", d.Run("RenameAttributesFromPrompt"))
        Assert.Equal({"NR", "*", "RAUM_NR", "*"}, DefTags(d, "ROOMTAG"))
        ' The references follow their definitions.
        Assert.Equal({"NR", "*", "RAUM_NR", "*"}, Tags(d, &H100))
    End Sub

    <Fact> Public Sub AttributeCountValue_NumbersEmptyValuesOrThePickedBlocksInOrder()
        Dim d As New Drawing(Unlocked())
        ' Only empty NR values are numbered, in reference order. 110 gets 5 formatted 000 with
        ' prefix T-, 101 keeps its 7, and 130 gets the next number, 6.
        d.Run("AttributeCountValue BlkNameFilter=win;DOOR AttTag=NR NewValStart=5 NewValFormat=000 NewValPrefix=T-")
        Assert.Equal({"T-005", "7", "T-006"}, Texts(d, &H110, &H120, &H130))
        ' The picks are 102, 103 (WIN, rejected by the name filter), 200 (a text, not a block
        ' reference) and 100; a blank line ends them.
        Dim out = d.Run("AttributeCountValue BlkNameFilter=DOOR AttTag=NR SelectManually=True", "102" & Lf & "103" & Lf & "200" & Lf & "100" & Lf & Lf)
        Assert.Contains("Not a valid entity type (based on blockname/layername-filter)", out)
        Assert.Contains("Not a AcDbBlockReference.", out)
        ' Numbering follows the pick order from 1: 102 gets 1 and 100 gets 2. The unpicked 101
        ' keeps 7.
        Assert.Equal({"2", "7", "1"}, Texts(d, &H110, &H120, &H130))
    End Sub

    <Fact> Public Sub AttributeFillWithValue_BuildsTheValueFromTheBlocksOwnTags_KeepsFilledValuesWhenAsked()
        Dim d As New Drawing(Unlocked())
        ' Placeholders between << and >> take the same reference's tag values, and nr matches NR.
        ' An empty NR gives -R1 and -R3. With NewValOverwriteExiting=False, 101's LABEL old is
        ' kept, so two attributes are filled.
        Assert.Contains("2 attributes filled.", d.Run("AttributeFillWithValue AttTag=LABEL NewValue=<<nr>>-<<ROOM>> NewValOverwriteExiting=False"))
        Assert.Equal({"-R1", "old", "-R3"}, Texts(d, &H113, &H123, &H133))
        ' A ">>" before the first "<<", and a "<<" that nothing closes, are plain text.
        Assert.Contains("3 attributes filled.", d.Run("AttributeFillWithValue AttTag=LABEL NewValue=a>>b<<ROOM>>c<<d"))
        Assert.Equal({"a>>bR1c<<d", "a>>bR2c<<d"}, Texts(d, &H113, &H123))
    End Sub

    <Fact> Public Sub ManualSelection_KeepsThePickedReferencesThatMatchNameAndLayer_AWrongHandleIsAskedAgain()
        ' 102 moves to layer LOCKED and the layer is no longer locked, so the layer filter
        ' decides, not a lock.
        Dim d As New Drawing(Unlocked().Replace("Handle=102 BlockTableRecord=DOOR", "Handle=102 Layer=LOCKED BlockTableRecord=DOOR").Replace("IsLocked=True", ""))
        ' The first answer, 999, is no handle in the drawing and is asked again. The second answer
        ' mixes space and comma separators. Of 103, 102, 100 and 200, only 100 is a reference on
        ' layer 0 with a LABEL.
        Dim out = d.Run("AttributeFillWithValue AttTag=LABEL NewValue=X ManualSelection=True LayerNameFilter=0", "999" & Lf & "103 102,100 200")
        Assert.Contains("Select blocks: ", out)
        Assert.Contains("*Invalid selection*", out)
        Assert.Contains("1 attributes filled.", out)
        Assert.Equal({"X", "old", ""}, Texts(d, &H113, &H123, &H133))
        ' A lone line feed selects nothing.
        Assert.Contains("No block-insertions found", d.Run("AttributeFillWithValue AttTag=LABEL NewValue=X ManualSelection=True", Lf))
    End Sub

End Class
