''' <summary>The layout and viewport jobs, run through the start.</summary>
Public Class LayoutJobsTests

    Private Shared ReadOnly Lf As String = vbLf
    ' Layout Sheet1 with viewport 200 (model space active in it) and 201; lines on A1 (100), B (101), C (102).
    Private Shared Function Sheet(Optional header As String = "Database Ctab=Sheet1 Cvport=#200") As String
        ' Another header, such as Ctab=Model, builds the same content with no viewport active.
        Return String.Join(Lf, header,
            "LayerTableRecord Name=A1 Color=5", "LayerTableRecord Name=A2 Color=6", "LayerTableRecord Name=B Color=2", "LayerTableRecord Name=C Color=3",
            "Line Handle=100 StartPoint=0,0,0 EndPoint=10,0,0 Layer=A1", "Line Handle=101 StartPoint=0,5,0 EndPoint=10,5,0 Layer=B",
            "Line Handle=102 StartPoint=0,9,0 EndPoint=10,9,0 Layer=C",
            "BlockTableRecord Name=*Paper_Space",
            "Viewport Handle=200 CenterPoint=100,100,0 Width=200 Height=150 ViewCenter=5,5 ViewHeight=20 On=True",
            "Viewport Handle=201 CenterPoint=300,100,0 Width=100 Height=100 ViewCenter=5,5 ViewHeight=20 On=True",
            "Layout LayoutName=Sheet1 BlockTableRecord=*Paper_Space")
    End Function

    Private Shared Function Vp(d As Drawing, handle As Long) As ObjectId
        ' Tests pass &H200 for Handle=200, the handle text being hexadecimal.
        Return d.Saved.GetObjectId(False, New Handle(handle), 0)
    End Function

    ''' <summary>The layers with a colour of their own in the viewport, as "name=colour".</summary>
    Private Shared Function Overridden(d As Drawing, handle As Long) As String()
        ' Checks only these five names, in this order, so results come out sorted. That includes
        ' layer 0, which Sheet doesn't declare.
        Return {"0", "A1", "A2", "B", "C"}.Where(Function(n) d.Layer(n).GetViewportOverrides(Vp(d, handle)).IsColorOverridden) _
            .Select(Function(n) n & "=" & d.Layer(n).GetViewportOverrides(Vp(d, handle)).Color.ToString()).ToArray()
    End Function

    Private Shared Function Frozen(d As Drawing, handle As Long) As String()
        Return d.Open(Of Viewport)(Vp(d, handle)).GetFrozenLayers().Cast(Of ObjectId).Select(Function(i) d.Open(Of LayerTableRecord)(i).Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact> Public Sub LayerViewportOverride_ColoursTheFilteredLayersInTheActiveViewportOnly()
        Dim d As New Drawing(Sheet())
        Assert.Contains("Result: True", d.Run("CADDIV_LayerViewportOverride ManualSelection=False LayerName=A* EntColor=1"))
        Assert.Equal({"A1=1", "A2=1"}, Overridden(d, &H200))
        Assert.Empty(Overridden(d, &H201))
        ' The layers' own colours, 5 and 6, stay unchanged: only the viewport gets the override.
        Assert.Equal({"5", "6"}, {d.Layer("A1").Color.ToString(), d.Layer("A2").Color.ToString()})
        Assert.Empty(Frozen(d, &H200))
    End Sub

    <Fact> Public Sub LayerViewportOverride_FreezesThePickedObjectsLayersInTheViewport()
        Dim d As New Drawing(Sheet())
        Assert.Contains("Result: True", d.Run("CADDIV_LayerViewportOverride EntColorOverride=False VPFreezeOverride=True", "100 101" & Lf))
        Assert.Equal({"A1", "B"}, Frozen(d, &H200))
        Assert.Empty(Frozen(d, &H201))
        Assert.Empty(Overridden(d, &H200))
    End Sub

    <Fact> Public Sub LayerViewportOverride_AnInvertedFilterOfSeveralPartsLeavesOutEveryPart()
        Dim d As New Drawing(Sheet())
        d.Run("CADDIV_LayerViewportOverride ManualSelection=False LayerName=A*;B LayerNameFilterInvert=True EntColor=4")
        ' Inverting A*;B over all layers leaves 0 and C. Every part of the list is excluded, not
        ' only the first.
        Assert.Equal({"0=4", "C=4"}, Overridden(d, &H200))
        d = New Drawing(Sheet())
        d.Run("CADDIV_LayerViewportOverride LayerName=A*;B LayerNameFilterInvert=True EntColor=4", "100 101 102" & Lf)
        ' Among the picked lines on A1, B and C, only C lies outside the inverted filter.
        Assert.Equal({"C=4"}, Overridden(d, &H200))
    End Sub

    <Fact> Public Sub LayerViewportOverride_StopsWithoutAViewportOrWithoutAnOverride()
        Dim d As New Drawing(Sheet("Database Ctab=Model"))
        Dim out = d.Run("CADDIV_LayerViewportOverride ManualSelection=False")
        ' Ctab=Model leaves no active viewport, so the job stops at once.
        Assert.Contains("No viewport active.", out)
        Assert.Contains("Result: False", out)
        d = New Drawing(Sheet())
        out = d.Run("CADDIV_LayerViewportOverride ManualSelection=False EntColorOverride=False")
        Assert.Contains("None of the overrides are activated, function cancelled.", out)
        Assert.Contains("Result: False", out)
        Assert.Empty(Overridden(d, &H200))
    End Sub

    <Theory>
    <InlineData("LayoutsFromModel BlockName_BorderBlock=FRAME")>
    <InlineData("Layout_From_Modelblock BlockName=FRAME Template_LayoutName=A3")>
    Public Sub LayoutJobs_TheLicenceCheckRefuses(steps As String)
        Dim d As New Drawing(Sheet())
        Dim out = d.Run(steps)
        Assert.Contains("Module not activated (", out)
        Assert.Contains("Result: False", out)
    End Sub

End Class
