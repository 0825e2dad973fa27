''' <summary>The drawing-level jobs (xrefs, save, block definitions) and the licensed ones, run through the start.</summary>
Public Class DrawingJobsTests

    Private Shared ReadOnly Lf As String = vbLf

    ''' <summary>
    ''' XA and XB point at files written into the test folder, XC at none. Binding prefixes the
    ''' layers with XA$0$ rather than keeping the XA| form. It keeps frozen and off states from
    ''' a.dwg and turns XA and XB into ordinary blocks, while XC stays an external reference.
    ''' </summary>
    <Fact> Public Sub BindXRefs_BindsTheResolvedXrefsKeepingFrozenAndOffLayers_TheMissingOneStaysAnXref()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=XA PathName=a.dwg", "BlockTableRecord Name=XB PathName=b.dwg", "BlockTableRecord Name=XC PathName=missing.dwg",
                                         "BlockTableRecord Name=*Model_Space", "BlockReference BlockTableRecord=XA", "BlockReference BlockTableRecord=XB", "BlockReference BlockTableRecord=XC"))
        ' The relative PathName finds a.dwg in the folder of in.dwg; it has to exist before Run is
        ' called.
        File.WriteAllText(d.FilePath("a.dwg"), String.Join(Lf, "LayerTableRecord Name=WALL IsFrozen=True", "LayerTableRecord Name=DOOR IsOff=True",
                                                           "Line EndPoint=1,0,0 Layer=WALL", "Line EndPoint=0,1,0 Layer=DOOR"))
        File.WriteAllText(d.FilePath("b.dwg"), "Line EndPoint=5,0,0")
        Assert.Contains("Result: True", d.Run("BindXRefs"))
        Assert.True(d.Layer("XA$0$WALL").IsFrozen)
        Assert.True(d.Layer("XA$0$DOOR").IsOff)
        Assert.Equal({"XA$0$DOOR", "XA$0$WALL"}, d.Entities("XA").Select(Function(e) e.Layer).OrderBy(Function(n) n))
        Assert.Equal(New Point3d(5, 0, 0), DirectCast(d.Entities("XB").Single(), Line).EndPoint)
        Dim blocks = d.Open(Of BlockTable)(d.Saved.BlockTableId)
        Assert.Equal({False, False, True}, {"XA", "XB", "XC"}.Select(Function(n) d.Open(Of BlockTableRecord)(blocks(n)).IsFromExternalReference))
        Assert.False(d.Open(Of LayerTable)(d.Saved.LayerTableId).Has("XA|WALL"))
    End Sub

    ''' <summary>
    ''' One TITLE reference whose NR attribute reads A.12; the trailing line break lets a test
    ''' append further references.
    ''' </summary>
    Private Const Titles As String = "BlockTableRecord Name=TITLE" & vbLf & "BlockTableRecord Name=*Model_Space" & vbLf &
        "BlockReference BlockTableRecord=TITLE" & vbLf & "AttributeReference Tag=NR TextString=A.12" & vbLf

    ''' <summary>
    ''' %FILENAME% gives the input name without extension, in, and %TITLE|NR% gives TITLE's NR value
    ''' A.12 with its dot turned into an underscore. The file is written under sub with extension
    ''' .DWG in AC1024 format, and closeAfterSave sends _CLOSE _YES.
    ''' </summary>
    <Fact> Public Sub SaveAs_WritesTheFileNamedFromTheTokensInTheChosenVersion_AndClosesIt()
        Dim d As New Drawing(Titles)
        Dim out = d.Run("SaveAs FileName=sub/%FILENAME%_%TITLE|NR% fileversion=AC1024 closeAfterSave=True")
        Assert.Contains("Command: (command ""_CLOSE"" ""_YES"")", out)
        Assert.Contains("Result: True", out)
        Dim saved As New Database(False, True)
        saved.ReadDwgFile(d.FilePath("sub/in_A_12.DWG"), FileShare.Read, True, "")
        Assert.Equal(DwgVersion.AC1024, saved.OriginalFileVersion)
        ' The fileversion property's converter also accepts the display name AutoCAD 2010 and maps
        ' it to AC1024.
        Assert.Equal(DwgVersion.AC1024, ComponentModel.TypeDescriptor.GetProperties(GetType(TORTERIO.CBox.AcScriptObjects_SaveAs))("fileversion").Converter.ConvertFromInvariantString("AutoCAD 2010"))
        ' SaveAs without a FileName saves over in.dwg itself, so the input's text afterwards
        ' starts with the saved drawing's header line.
        d.Run("SaveAs")
        Assert.StartsWith("# drawing of the CAD stand-in", File.ReadAllText(d.FilePath("in.dwg")))
    End Sub

    ''' <summary>
    ''' Two TITLE references with different NR values, A.12 and B, make %TITLE|NR% resolve to XXX. A
    ''' % with no closing partner, as in 50%, fails the job and writes no file.
    ''' </summary>
    <Fact> Public Sub SaveAs_DifferingValuesGiveXXX_ALonePercentSavesNothing()
        Dim d As New Drawing(Titles & "BlockReference BlockTableRecord=TITLE" & Lf & "AttributeReference Tag=NR TextString=B")
        d.Run("SaveAs FileName=%TITLE|NR%")
        Assert.True(File.Exists(d.FilePath("XXX.DWG")))
        Assert.Contains("Result: False", d.Run("SaveAs FileName=%FILENAME%_50%"))
        Assert.False(File.Exists(d.FilePath("in_50%.DWG")))
    End Sub

    ''' <summary>
    ''' NEAR's geometry lies around its base point, while FAR lies at 100..110, so only FAR is
    ''' listed and its references 101 and 102 are selected. NEAR's attribute definition at 200,200
    ''' does not get it listed.
    ''' </summary>
    <Fact> Public Sub FindBlockDefIrregularBasepoint_ListsAndSelectsTheBlockDrawnFarFromItsBase()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=NEAR", "Line StartPoint=-5,-5,0 EndPoint=5,5,0", "AttributeDefinition Tag=NR Position=200,200,0",
                                         "BlockTableRecord Name=FAR", "Line StartPoint=100,100,0 EndPoint=110,110,0",
                                         "BlockTableRecord Name=*Model_Space", "BlockReference BlockTableRecord=NEAR Handle=100",
                                         "BlockReference BlockTableRecord=FAR Handle=101", "BlockReference BlockTableRecord=FAR Handle=102"))
        Dim out = d.Run("FindBlockDefIrregularBasepoint")
        Assert.Contains("FAR" & vbNewLine & "Selected: 101,102", out)
        Assert.DoesNotContain("NEAR", out)
    End Sub

    ''' <summary>
    ''' A far block with no references is still listed; nothing is selected and the job still
    ''' succeeds.
    ''' </summary>
    <Fact> Public Sub FindBlockDefIrregularBasepoint_AFarBlockWithoutReferences_IsListedWithNothingSelected()
        Dim out = New Drawing("BlockTableRecord Name=FAR" & Lf & "Line StartPoint=100,100,0 EndPoint=110,110,0").Run("FindBlockDefIrregularBasepoint")
        Assert.Contains("FAR", out)
        Assert.DoesNotContain("Selected:", out)
        Assert.Contains("Result: True", out)
    End Sub

    ''' <summary>
    ''' DOOR2 is DOOR without the deleted NR. The template's ROOM definition is added after the
    ''' remaining ones and keeps its layer ATT. The template's TYPE is not taken, so TYPE keeps its
    ''' empty text rather than other, and the template's line is not copied. DOOR itself is
    ''' unchanged.
    ''' </summary>
    <Fact> Public Sub BlockDefCopy_CopiesWithoutTheDeletedAttributesPlusTheTemplates_OrStopsOnAMissingBlock()
        Dim d As New Drawing(String.Join(Lf, "BlockTableRecord Name=DOOR", "Line EndPoint=10,0,0", "AttributeDefinition Tag=NR", "AttributeDefinition Tag=TYPE"))
        File.WriteAllText(d.FilePath("atts.dwg"), String.Join(Lf, "LayerTableRecord Name=ATT", "AttributeDefinition Tag=ROOM Layer=ATT", "AttributeDefinition Tag=TYPE TextString=other", "Line EndPoint=1,0,0"))
        Assert.Contains("Result: True", d.Run("BlockDefCopy OldBlockName=DOOR NewBlockName=DOOR2 Attributes2Delete=NR NewAttMusterFile=" & d.FilePath("atts.dwg")))
        Dim tags = Function(b As String) String.Join(",", d.Entities(b).Select(Function(e) If(TypeOf e Is AttributeDefinition, DirectCast(e, AttributeDefinition).Tag & "/" & e.Layer & "/" & DirectCast(e, AttributeDefinition).TextString, e.GetType().Name)))
        Assert.Equal("Line,TYPE/0/,ROOM/ATT/", tags("DOOR2"))
        Assert.Equal("Line,NR/0/,TYPE/0/", tags("DOOR"))
        ' A source block missing from the drawing stops the job with its message and Result:
        ' False.
        Dim out = d.Run("BlockDefCopy OldBlockName=GATE NewBlockName=GATE2 NewAttMusterFile=" & d.FilePath("atts.dwg"))
        Assert.Contains("Block GATE does not exist in current drawing.", out)
        Assert.Contains("Result: False", out)
        ' An attribute template file that cannot be read as a drawing also ends in Result: False.
        File.WriteAllText(d.FilePath("bad.dwg"), "not a drawing")
        Assert.Contains("Result: False", d.Run("BlockDefCopy OldBlockName=DOOR NewBlockName=DOOR2 NewAttMusterFile=" & d.FilePath("bad.dwg")))
    End Sub

    ''' <summary>
    ''' Three licensed jobs in one run each give Result: False. Two of them report the same module
    ''' in the not-activated message, and the export folder is never created.
    ''' </summary>
    <Fact> Public Sub LicensedJobs_AreRefused()
        Dim d As New Drawing("BlockTableRecord Name=DOOR" & Lf & "Line EndPoint=1,0,0")
        Dim out = d.Run("BlockDefs_2_Dwg ExportFolder=" & d.FilePath("exp") & " CADBLOCK_BlockInBlockList CADDIV_FlaechenSumme")
        Assert.Equal(3, out.Split({"Result: False"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(2, out.Split({"Module not activated (CBox_Advanced/TORTERIOCBox)."}, StringSplitOptions.None).Length - 1)
        Assert.False(Directory.Exists(d.FilePath("exp")))
    End Sub

End Class
