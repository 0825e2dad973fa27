''' <summary>The command-line jobs, run through the start: the text they send, the settings they set
''' and restore, and the licence refusal of the selection and export jobs.</summary>
Public Class CommandLineJobsTests

    Private Shared ReadOnly Lf As String = vbLf
    ''' <summary>
    ''' The drawing every test here starts from: its current layer is AB-WALL, so the restore checks
    ''' expect AB-WALL back, and the AB- prefix is what the regex test captures.
    ''' </summary>
    Private Const DrawingText As String = "Database Clayer=AB-WALL" & vbLf & "LayerTableRecord Name=AB-WALL Color=3"
    ''' <summary>
    ''' Template holding the layer, linetype, styles and block the AcadCommand tests ask for by
    ''' name; DrawingText has none of them, so finding them in the saved drawing shows they came
    ''' from here.
    ''' </summary>
    Private Shared ReadOnly Template As String = String.Join(Lf,
        "LayerTableRecord Name=WALL Color=5", "LinetypeTableRecord Name=DASHED", "TextStyleTableRecord Name=Notes", "DimStyleTableRecord Name=ISO Dimtxt=3.5",
        "MLeaderStyle Name=Arrows", "BlockTableRecord Name=DOOR", "Line StartPoint=0,0,0 EndPoint=1,0,0")

    ''' <summary>
    ''' Name of the symbol table record behind an id of the saved drawing, so current layer,
    ''' linetype and style settings are compared by name rather than by id.
    ''' </summary>
    Private Shared Function Name(d As Drawing, id As ObjectId) As String
        Return d.Open(Of SymbolTableRecord)(id).Name
    End Function

    ''' <summary>
    ''' Run splits the steps on spaces, so this string holds two jobs. Trailing semicolons add no
    ''' line: (princ);; echoes as one progn line. In (princ);(terpri), the (terpri) part shows on an
    ''' indented continuation line. Neither job may end in a cancel.
    ''' </summary>
    <Fact> Public Sub AcadLisp_SendsTheStatementInProgn_OneInputLineForEachSemicolon()
        Dim d As New Drawing(DrawingText)
        Dim out = d.Run("AcadLisp LispStr=(princ);; AcadLisp LispStr=(princ);(terpri)")
        Assert.Contains("Command: (progn (princ))" & Environment.NewLine & "Result: True", out)
        Assert.Contains("Command: (progn (princ)" & Environment.NewLine & "    (terpri))" & Environment.NewLine & "Result: True", out)
        Assert.DoesNotContain("*Cancel*", out)
    End Sub

    ''' <summary>
    ''' No CommandRestoreProperties is given, yet afterwards the saved settings are AB-WALL and
    ''' ByLayer again. During the command WALL, colour 10,20,30, lineweight 0.35 and DASHED were
    ''' current.
    ''' </summary>
    <Fact> Public Sub AcadCommand_SetsLayerAndStylesFromTheTemplate_AndRestoresAfterTheCommand()
        Dim d As New Drawing(DrawingText, Template)
        Dim out = d.Run("AcadCommand CommandStr=_LINE;0,0;10,0;; LayerName=WALL EntColorStr=10,20,30 EntLineweight=0.35 EntLinetypeName=DASHED TextStyleName=Notes DimStyleName=ISO MLeaderStyleName=Arrows")
        ' Each semicolon part after the command name is echoed as an indented input line, and the
        ' empty part of ;; appears as <ENTER>.
        Assert.Contains("Command: _LINE" & Environment.NewLine & "    0,0" & Environment.NewLine & "    10,0" & Environment.NewLine & "    <ENTER>", out)
        ' WALL keeps colour 5 from the template, so EntColorStr sets the current entity colour,
        ' not the layer colour.
        Assert.Equal(5, d.Layer("WALL").Color.ColorIndex)
        Assert.Equal({"AB-WALL", "ByLayer", "ByLayer", "ByLayer"}, {Name(d, d.Saved.Clayer), d.Saved.Cecolor.ToString(), d.Saved.Celweight.ToString(), Name(d, d.Saved.Celtype)})
        ' The styles came from the template, and the end of the command restores them too.
        Assert.True(d.Open(Of TextStyleTable)(d.Saved.TextStyleTableId).Has("Notes"))
        ' The text, dimension and multileader styles and the dimension text height are back to
        ' Standard and 2.5, although the template's ISO style has Dimtxt=3.5.
        Assert.Equal({"Standard", "Standard"}, {Name(d, d.Saved.Textstyle), Name(d, d.Saved.Dimstyle)})
        Assert.Equal(2.5, d.Saved.Dimtxt)
        Assert.Equal("Standard", d.Open(Of MLeaderStyle)(d.Saved.MLeaderstyle).Name)
    End Sub

    ''' <summary>
    ''' With CommandRestoreProperties=False the values made current stay saved. byBlock and Default
    ''' become ByBlock and ByLineWeightDefault. NEW, found in neither drawing nor template, exists
    ''' afterwards with colour 7.
    ''' </summary>
    <Fact> Public Sub AcadCommand_WithoutRestore_KeepsTheSettingsItMadeCurrent()
        Dim d As New Drawing(DrawingText, Template)
        d.Run("AcadCommand CommandStr=_CIRCLE;0,0;5 CommandRestoreProperties=False LayerName=NEW EntColor=byBlock EntLineweight=Default EntLinetypeName=byBlock")
        Assert.Equal({"NEW", "ByBlock", "ByLineWeightDefault", "ByBlock"}, {Name(d, d.Saved.Clayer), d.Saved.Cecolor.ToString(), d.Saved.Celweight.ToString(), Name(d, d.Saved.Celtype)})
        Assert.Equal(7, d.Layer("NEW").Color.ColorIndex)
    End Sub

    ''' <summary>
    ''' Without a trailing ;; the LINE command is left waiting. Auto-finalize ends it with
    ''' &lt;ENTER&gt;. With auto-finalize set to False the command is cancelled instead, and the
    ''' current layer returns to AB-WALL.
    ''' </summary>
    <Fact> Public Sub AcadCommand_UnfinishedCommand_AutoFinalizeSendsEnter_ElseTheCancelRestores()
        Dim d As New Drawing(DrawingText)
        Dim out = d.Run("AcadCommand CommandStr=_LINE;0,0;10,0 LayerName=WALL")
        Assert.Contains("    10,0" & Environment.NewLine & "    <ENTER>", out)
        out = d.Run("AcadCommand CommandStr=_LINE;0,0;10,0 LayerName=WALL CommandAutoFinalize=False")
        Assert.Contains("    10,0" & Environment.NewLine & "*Cancel*", out)
        Assert.Equal("AB-WALL", Name(d, d.Saved.Clayer))
    End Sub

    ''' <summary>
    ''' The drawing has no DOOR block, so INSERT takes the definition from the template; the saved
    ''' DOOR definition holds the template's single line.
    ''' </summary>
    <Fact> Public Sub AcadCommand_Insert_BringsTheBlockFromTheTemplate()
        Dim d As New Drawing(DrawingText, Template)
        Assert.Contains("Command: _INSERT" & Environment.NewLine & "    DOOR", d.Run("AcadCommand CommandStr=_INSERT;DOOR;0,0;;;"))
        Assert.Single(d.Entities("DOOR"))
    End Sub

    ''' <summary>
    ''' A template that cannot be read fails the job with the error text and Result: False, yet the
    ''' layer and colour set for the command are still restored.
    ''' </summary>
    <Fact> Public Sub AcadCommand_ABrokenTemplate_EndsInTheErrorMessageWithTheSettingsRestored()
        Dim d As New Drawing(DrawingText, "not a drawing")
        Dim out = d.Run("AcadCommand CommandStr=_INSERT;DOOR;0,0;; LayerName=WALL EntColor=1")
        Assert.Contains("Error occured during 'executeFunction'", out)
        Assert.Contains("Result: False", out)
        Assert.Equal({"AB-WALL", "ByLayer"}, {Name(d, d.Saved.Clayer), d.Saved.Cecolor.ToString()})
    End Sub

    ''' <summary>
    ''' A LayerName part in angle brackets is a regex applied to the current layer name: ^(..) on
    ''' AB-WALL gives AB, so the layer becomes AB_NEW. The invalid pattern ( is kept, with its
    ''' brackets turned to underscores, giving _(__X.
    ''' </summary>
    <Fact> Public Sub AcadCommandExtended_LayerNameFromTheCurrentLayerByRegex_BadRegexGivesUnderscores()
        Dim d As New Drawing(DrawingText)
        d.Run("AcadCommandExtended CommandStr=_LINE;0,0;1,1;; CommandRestoreProperties=False LayerName=<^(..)>_NEW")
        Assert.Equal("AB_NEW", Name(d, d.Saved.Clayer))
        d.Run("AcadCommandExtended CommandStr=_LINE;0,0;1,1;; CommandRestoreProperties=False LayerName=<(>_X")
        Assert.Equal("_(__X", Name(d, d.Saved.Clayer))
    End Sub

    ''' <summary>
    ''' Three jobs in one run each answer with the module-not-activated message naming its own
    ''' module.
    ''' </summary>
    <Fact> Public Sub SelectionAndExportJobs_AreRefusedByTheLicenceCheck()
        Dim d As New Drawing(DrawingText)
        Dim out = d.Run("GetSelection SSGetFilterStr=(0.""LINE"") Selection_CHPROP AcadAttExport")
        For Each m In {"CBox/TORTERIOCBox", "CBox_Advanced/TORTERIOCBox", "CBox_BlockRefExport_XML/TORTERIOCBox"}
            Assert.Contains("Module not activated (" & m & ").", out)
        Next
        ' Splitting the output on Result: False gives one more part than there are matches, so 4
        ' parts mean 3 refused jobs.
        Assert.Equal(3, Split(out, "Result: False").Length - 1)
    End Sub

End Class
