
''' <summary>The interactive jobs, run through the start with the picks and points on standard input.</summary>
Public Class PromptJobsTests

    Private Shared ReadOnly Lf As String = vbLf
    ' DOOR (base point 5,0) at 100,0 (102, attributes NR 103 and TYPE 104), WIN (105), DOOR at 200,0 turned 90° and scaled 2 (106, NR 107).
    Private Shared ReadOnly Blocks As String = String.Join(Lf,
        "BlockTableRecord Name=DOOR Origin=5,0,0", "Line StartPoint=0,0,0 EndPoint=10,0,0 Handle=110", "AttributeDefinition Tag=NR Handle=111",
        "BlockTableRecord Name=WIN", "Line StartPoint=0,0,0 EndPoint=5,0,0 Handle=120",
        "BlockTableRecord Name=*Model_Space",
        "BlockReference BlockTableRecord=DOOR Position=100,0,0 Handle=102",
        "AttributeReference Tag=NR Position=100,5,0 Handle=103", "AttributeReference Tag=TYPE Position=100,8,0 Handle=104",
        "BlockReference BlockTableRecord=WIN Handle=105",
        "BlockReference BlockTableRecord=DOOR Position=200,0,0 Rotation=1.5707963267948966 ScaleFactors=2,2,2 Handle=106",
        "AttributeReference Tag=NR Position=200,10,0 Handle=107",
        "Line StartPoint=0,0,0 EndPoint=1,1,0 Handle=108")

    Private Shared Function Hidden(d As Drawing) As Boolean()
        ' Reads the Invisible flags of NR on door 102, TYPE on door 102 and NR on door 106, in
        ' that order.
        Return {&H103, &H104, &H107}.Select(Function(h) Obj(Of AttributeReference)(d, h).Invisible).ToArray()
    End Function

    <Fact> Public Sub AttributeChangeVisibility_HidesThePickedAttributeOrAllOfAPickedBlock()
        Dim d As New Drawing(Blocks)
        Dim out = d.Run("AttributeChangeVisibility AttNewVisibility=False BlkNameFilter=DOOR;GATE", "102>104" & Lf & "105>120" & Lf & "106>110" & Lf)
        Assert.Contains("Selected Block 'WIN' does not match BlockNameFilter.", out)
        Assert.Contains("Result: True", out)
        Assert.Equal({False, True, True}, Hidden(d))
    End Sub

    <Fact> Public Sub AttributeChangeVisibility2_HidesTheTagOfEveryMatchingBlock()
        Dim d As New Drawing(Blocks)
        ' The filter matches regardless of case, so both DOOR references and WIN qualify. Only the
        ' DOORs carry NR, giving 103 and 107: two changes.
        Assert.Contains("Attributs modified: 2", d.Run("AttributeChangeVisibility2 AttNewVisibility=False BlkNameFilter=win;do* AttTag=NR"))
        Assert.Equal({True, False, True}, Hidden(d))
    End Sub

    <Fact> Public Sub ChgBlockBase_MovesTheBaseToThePointAndKeepsEveryReferenceInPlace()
        Dim d As New Drawing(Blocks)
        ' Picks reference 106 (at 200,0, turned 90°, scale 2) and gives the new base 200,10.
        Assert.Contains("Result: True", d.Run("ChgBlockBase", "106" & Lf & "200,10"))
        Dim line = Obj(Of Line)(d, &H110)
        AssertAt(New Point3d(-10, 0, 0), line.StartPoint)
        AssertAt(New Point3d(200, 10, 0), Obj(Of BlockReference)(d, &H106).Position)
        AssertAt(New Point3d(105, 0, 0), Obj(Of BlockReference)(d, &H102).Position)
        ' The definition's entities shift by -10 in x while references move. For 102, the line
        ' start was at 100+(0-5) = 95 and stays at 105-10 = 95. For 106, the turned and doubled
        ' offset gives 200,-10 both before and after.
        AssertAt(New Point3d(200, -10, 0), line.StartPoint.TransformBy(Obj(Of BlockReference)(d, &H106).BlockTransform))
    End Sub

    <Fact> Public Sub Prompts_EnterOrCancelEndTheJobs_AWrongPickIsAskedAgain()
        Dim d As New Drawing(Blocks)
        Dim out = d.Run("ChgBlockBase", Lf)
        Assert.Contains("No block selected.", out)
        Assert.Contains("Result: False", out)
        ' 108 is a line, 999 is no object and each is asked again. Then 106 is accepted, and the
        ' cancel at the point prompt leaves it in place.
        out = d.Run("ChgBlockBase", "108" & Lf & "999" & Lf & "106" & Lf & "cancel")
        Assert.Contains("Not a AcDbBlockReference.", out)
        Assert.Contains("*Invalid selection*", out)
        Assert.Contains("No point defined.", out)
        Assert.Equal(New Point3d(200, 0, 0), Obj(Of BlockReference)(d, &H106).Position)
        ' The empty line after the refused line ends the picking. 102>110 is never used, so
        ' nothing is hidden and the result is still True.
        out = d.Run("AttributeChangeVisibility AttNewVisibility=False", "108" & Lf & Lf & "102>110")
        Assert.Contains("not a Block and not an Attribute ('Line')", out)
        Assert.Contains("Result: True", out)
        Assert.Equal({False, False, False}, Hidden(d))
    End Sub

    Private Shared Sub AssertAt(expected As Point3d, actual As Point3d)
        ' Compares with IsEqualTo's tolerance and shows the actual point when it fails.
        Assert.True(actual.IsEqualTo(expected), actual.ToString())
    End Sub

End Class
