' Console and settings are shared by the whole run: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs of ScriptObjects.vb and CreateTextstyle.vb, run through the start.</summary>
Public Class ScriptObjectsTests

    ''' <summary>
    ''' Ends with vbLf so that tests can append further description lines.
    ''' </summary>
    Private Const Base As String = "Database Clayer=WALL" & vbLf &
        "LayerTableRecord Name=WALL Color=3" & vbLf &
        "TextStyleTableRecord Name=Notes FileName=romans.shx" & vbLf

    <Fact> Public Sub CreateLayer_CopiesTheCurrentLayerAndMakesItCurrent()
        Dim d As New Drawing(Base)
        Assert.Contains("Result: True", d.Run("CreateLayer LayerName=WALLS"))
        ' With no template, the new layer copies colour 3 of the current layer WALL and becomes
        ' current.
        Assert.Equal(3, d.Layer("WALLS").Color.ColorIndex)
        Assert.Equal("WALLS", d.Open(Of LayerTableRecord)(d.Saved.Clayer).Name)
    End Sub

    <Fact> Public Sub CreateLayer_TakesTheTemplateLayer_OrLeavesTheCurrentOneWhenNotActivated()
        ' As the expectations show, the second description acts as the template. WALLS takes
        ' colour 1 from it, and with CommandAutoFinalize=False, WALL stays current.
        Dim d As New Drawing(Base, "LayerTableRecord Name=WALLS Color=1")
        d.Run("CreateLayer LayerName=WALLS CommandAutoFinalize=False")
        Assert.Equal(1, d.Layer("WALLS").Color.ColorIndex)
        Assert.Equal("WALL", d.Open(Of LayerTableRecord)(d.Saved.Clayer).Name)
    End Sub

    <Fact> Public Sub CreateLayer_BlankNameStopsWithItsMessage()
        Dim d As New Drawing(Base)
        Dim out = d.Run("CreateLayer LayerName=")
        Assert.Contains("No layer-name defined", out)
        Assert.Contains("Result: False", out)
    End Sub

    <Fact> Public Sub CreateLayer_ForbiddenCharacterIsRefusedWithItsMessage_AndTheRunGoesOn()
        Dim d As New Drawing(Base)
        ' One Run holds two steps. The refused name is only reported, and the second CreateLayer
        ' still runs.
        Dim out = d.Run("CreateLayer LayerName=A<B CreateLayer LayerName=WALLS")
        Assert.Contains("[msgbox] Layer-Name contains invalid characters", out)
        Assert.False(d.Open(Of LayerTable)(d.Saved.LayerTableId).Has("A<B"))
        Assert.Equal(3, d.Layer("WALLS").Color.ColorIndex)
    End Sub

    <Fact> Public Sub CreateDimstyle_FromTemplate_SetsTheDimensionValuesWhenMadeCurrent()
        Dim d As New Drawing(Base, "TextStyleTableRecord Name=ISO FileName=isocp.shx" & vbLf & "DimStyleTableRecord Name=D2 Dimtxt=3.5 Dimtxsty=ISO")
        Assert.Contains("Result: True", d.Run("CreateDimstyle DimstyleName=D2"))
        Dim ds = d.Open(Of DimStyleTableRecord)(d.Saved.Dimstyle)
        Assert.Equal("D2", ds.Name)
        ' Making D2 current sets the drawing's Dimtxt to D2's 3.5, and its text style ISO is
        ' brought along from the template.
        Assert.Equal(3.5, d.Saved.Dimtxt)
        Assert.Equal("ISO", d.Open(Of TextStyleTableRecord)(ds.Dimtxsty).Name)
    End Sub

    <Fact> Public Sub CreateTextstyle_CopiesTheCurrentStyleWhenTheTemplateHasNone()
        Dim d As New Drawing(Base & "Database Textstyle=Notes")
        Dim out = d.Run("CreateTextstyle TextstyleName=T2")
        Assert.Contains("'T2' not found in the template", out)
        Dim ts = d.Open(Of TextStyleTableRecord)(d.Saved.Textstyle)
        Assert.Equal("T2", ts.Name)
        ' T2 is missing from the template, so the current style Notes is copied with its font
        ' file.
        Assert.Equal("romans.shx", ts.FileName)
    End Sub

    <Fact> Public Sub ChangeTextstyle_ReplacesTheOldStyleEverywhere()
        Dim d As New Drawing(Base & "LayerTableRecord Name=LOCKED IsLocked=True" & vbLf &
            "BlockTableRecord Name=TAG" & vbLf &
            "AttributeDefinition Tag=NR TextStyle=Notes" & vbLf &
            "DBText TextString=inner TextStyle=Notes" & vbLf &
            "BlockTableRecord Name=*Model_Space" & vbLf &
            "DBText TextString=a TextStyle=Notes" & vbLf &
            "DBText TextString=b TextStyle=Standard" & vbLf &
            "MText Contents=c TextStyle=Notes" & vbLf &
            "BlockReference BlockTableRecord=TAG Layer=LOCKED" & vbLf &
            "AttributeReference Tag=NR TextStyle=Notes Layer=0",
            "TextStyleTableRecord Name=ISO FileName=isocp.shx")
        Assert.Contains("Result: True", d.Run("ChangeTextstyle TextstyleNameOLD=Notes TextstyleNameNEW=ISO"))
        ' MText and DBText hold the style in separate properties. Attribute definitions and
        ' references are DBText, so this one lambda serves all of them.
        Dim style = Function(e As Entity) d.Open(Of TextStyleTableRecord)(If(TypeOf e Is MText, DirectCast(e, MText).TextStyleId, DirectCast(e, DBText).TextStyleId)).Name
        Dim ms = d.Entities()
        Assert.Equal({"ISO", "Standard", "ISO"}, ms.Where(Function(e) Not TypeOf e Is BlockReference).Select(style))
        ' The attribute on layer 0 is changed even though its block reference sits on the locked
        ' layer.
        Assert.Equal("ISO", style(d.Open(Of AttributeReference)(DirectCast(ms.Last(), BlockReference).AttributeCollection(0))))
        ' The block definition's attribute definition and text are changed as well.
        Assert.All(d.Entities("TAG"), Sub(e) Assert.Equal("ISO", style(e)))
    End Sub

    <Fact> Public Sub ChangeTextstyle_AnEntityOnALockedLayerRollsBackTheWholeRun()
        Dim d As New Drawing(Base & "LayerTableRecord Name=LOCKED IsLocked=True" & vbLf &
            "DBText TextString=a TextStyle=Notes" & vbLf & "DBText TextString=b TextStyle=Notes Layer=LOCKED",
            "TextStyleTableRecord Name=ISO")
        Dim out = d.Run("ChangeTextstyle TextstyleNameOLD=Notes TextstyleNameNEW=ISO")
        Assert.Contains("Error changing textstyle", out)
        Assert.Contains("Result: False", out)
        Assert.All(d.Entities(), Sub(e) Assert.Equal("Notes", DirectCast(e, DBText).TextStyleName))
        ' After the failure, no text changes and ISO is not taken into the drawing from the
        ' template.
        Assert.False(d.Open(Of TextStyleTable)(d.Saved.TextStyleTableId).Has("ISO"))
    End Sub

End Class
