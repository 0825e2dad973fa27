Imports System.ComponentModel
Imports System.Drawing.Design
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Module CBoxToolsCAD

    ''' <summary>The property grid's converters and editors named in the script objects' attributes.</summary>
    Public Class CBoxTypeConverters

        ''' <summary>Editor of a file name: an open-file dialog with the Filter of the kind of file.</summary>
        Public MustInherit Class FileSelectTypeEditor
            Inherits UITypeEditor
            ''' <summary>
            ''' Each subclass supplies an OpenFileDialog filter as "label|patterns", with several
            ''' patterns separated by ";".
            ''' </summary>
            Protected MustOverride ReadOnly Property Filter As String
            ''' <summary>
            ''' Modal makes the property grid show a "..." button that calls EditValue, instead of a
            ''' drop-down.
            ''' </summary>
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function
            ''' <summary>
            ''' The dialog opens on the current file name; if the user cancels, the old value is
            ''' returned, so the property stays unchanged.
            ''' </summary>
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using dlg As New OpenFileDialog With {.Filter = Filter, .FileName = CStr(value)}
                    Return If(dlg.ShowDialog() = DialogResult.OK, dlg.FileName, value)
                End Using
            End Function
        End Class

        ''' <summary>Configuration lists (*.cfg, *.txt, *.csv).</summary>
        Public Class FileSelectTypeEditor_CFG_OPEN
            Inherits FileSelectTypeEditor
            Protected Overrides ReadOnly Property Filter As String = "CFG (*.cfg;*.txt;*.csv)|*.cfg;*.txt;*.csv"
        End Class

        ''' <summary>Drawings (*.dwg).</summary>
        Public Class FileSelectTypeEditor_DWG_OPEN
            Inherits FileSelectTypeEditor
            Protected Overrides ReadOnly Property Filter As String = "DWG (*.dwg)|*.dwg"
        End Class

        ''' <summary>The drawing file versions by the names a user picks ("AutoCAD 2018", ...); the
        ''' version's own name (AC1032, Current) is taken too.</summary>
        Public Class AcFileVersionConverter
            Inherits TypeConverter
            ''' <summary>
            ''' One table serves both directions: ConvertFrom looks up a name to get a version, and
            ''' ConvertTo searches the values to find a version's name.
            ''' </summary>
            Private Shared ReadOnly Names As New Dictionary(Of String, DwgVersion) From {
                {"AutoCAD 2000", DwgVersion.AC1015}, {"AutoCAD 2004", DwgVersion.AC1018}, {"AutoCAD 2007", DwgVersion.AC1021},
                {"AutoCAD 2010", DwgVersion.AC1024}, {"AutoCAD 2013", DwgVersion.AC1027}, {"AutoCAD 2018", DwgVersion.AC1032}}
            ''' <summary>
            ''' Together with GetStandardValuesExclusive returning True, the grid shows a drop-down
            ''' of versions and accepts no free text.
            ''' </summary>
            Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            ''' <summary>
            ''' The grid shows these DwgVersion values through ConvertTo, so the list reads "AutoCAD
            ''' 2000" … "AutoCAD 2018".
            ''' </summary>
            Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
                Return New StandardValuesCollection(Names.Values.ToArray)
            End Function
            Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
                Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
            End Function
            ''' <summary>
            ''' For example, " autocad 2013 " matches a key once trimmed and with case ignored,
            ''' giving AC1027, while "ac1032" matches no key and goes to Enum.Parse, giving AC1032.
            ''' Unknown text makes Enum.Parse throw an ArgumentException.
            ''' </summary>
            Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
                If Not TypeOf value Is String Then Return MyBase.ConvertFrom(context, culture, value)
                Dim name = Names.Keys.FirstOrDefault(Function(k) k.Equals(CStr(value).Trim, StringComparison.OrdinalIgnoreCase))
                Return If(name IsNot Nothing, Names(name), [Enum].Parse(GetType(DwgVersion), CStr(value).Trim, True))
            End Function
            ''' <summary>
            ''' Only versions in the table have a name. For any other DwgVersion, First finds no
            ''' match and throws InvalidOperationException.
            ''' </summary>
            Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
                If destinationType Is GetType(String) AndAlso TypeOf value Is DwgVersion Then Return Names.First(Function(kv) kv.Value = CType(value, DwgVersion)).Key
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End Function
        End Class

        ''' <summary>Editor of a longer text: a dialog with a multi-line text box.</summary>
        Public Class FTextEditor
            Inherits UITypeEditor
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function
            ''' <summary>
            ''' The form's title is the property's display name, or no title when there is no
            ''' context. If the form is closed without OK, the original value is returned.
            ''' </summary>
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using frm As New Form With {.Text = context?.PropertyDescriptor?.DisplayName, .Width = 400, .Height = 300}
                    Dim txt As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = CStr(value)}
                    ' Setting DialogResult on the button makes a click close the form with OK, so
                    ' no click handler is needed.
                    Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                    ' The text box is added first, so docking lays it out last and it fills the
                    ' space left above the bottom-docked button.
                    frm.Controls.Add(txt)
                    frm.Controls.Add(ok)
                    Return If(frm.ShowDialog() = DialogResult.OK, txt.Text, value)
                End Using
            End Function
        End Class

        ''' <summary>The colour of a text: "byLayer", "byBlock", an index "1".."255" or "r,g,b" (any
        ''' case, blanks ignored); Nothing for any other text.</summary>
        Public Shared Function ColorStrToColor(ByVal ColorStr As String) As Color
            ' A null input is treated as empty, and all blanks are removed, so " 10, 20 ,30 " is
            ' read as "10,20,30".
            Dim s As String = If(ColorStr, "").Replace(" ", "")
            Dim idx As Short
            ' These follow AutoCAD's index convention: 256 stands for ByLayer and 0 for ByBlock.
            If s.Equals("byLayer", StringComparison.OrdinalIgnoreCase) Then Return Color.FromColorIndex(ColorMethod.ByLayer, 256)
            If s.Equals("byBlock", StringComparison.OrdinalIgnoreCase) Then Return Color.FromColorIndex(ColorMethod.ByBlock, 0)
            ' "7" gives ACI colour 7. "0" and "256" fail the range check and fall through to the
            ' r,g,b test, which then finds only one part and yields Nothing.
            If Short.TryParse(s, idx) AndAlso idx >= 1 AndAlso idx <= 255 Then Return Color.FromColorIndex(ColorMethod.ByAci, idx)
            Dim rgb As String() = s.Split(","c)
            Dim r, g, b As Byte
            ' Byte.TryParse rejects parts above 255 and negative parts, so "300,0,0" yields
            ' Nothing rather than a clamped colour.
            If rgb.Length = 3 AndAlso Byte.TryParse(rgb(0), r) AndAlso Byte.TryParse(rgb(1), g) AndAlso Byte.TryParse(rgb(2), b) Then Return Color.FromRgb(r, g, b)
            ' Callers must check for Nothing, because text that matches none of the forms gives no
            ' colour.
            Return Nothing
        End Function

        ''' <summary>The text of a colour as ColorStrToColor reads it; Nothing gives "byLayer".</summary>
        Public Shared Function ColorToColorStr(ByVal Col As Color) As String
            ' Mapping Nothing to "byLayer" means ColorStrToColor reads this text back as a ByLayer
            ' colour.
            If Col Is Nothing OrElse Col.IsByLayer Then Return "byLayer"
            If Col.IsByBlock Then Return "byBlock"
            If Col.IsByAci Then Return Col.ColorIndex.ToString
            ' A true colour is written with no blanks, for example "10,20,30", which
            ' ColorStrToColor parses back to the same RGB values.
            Return Col.Red & "," & Col.Green & "," & Col.Blue
        End Function

        ''' <summary>Editor of a colour: the colour dialog (true colours).</summary>
        Public Class AcColorConverter
            Inherits UITypeEditor
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function
            ''' <summary>
            ''' The Windows colour dialog returns a System.Drawing colour, and only its R, G and B
            ''' are carried over. The result is always a true colour, never an ACI, byLayer or
            ''' byBlock colour.
            ''' </summary>
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using dlg As New ColorDialog
                    If dlg.ShowDialog() <> DialogResult.OK Then Return value
                    Return Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B)
                End Using
            End Function
        End Class

        ''' <summary>Editor of a linetype name: a list of "byLayer", "byBlock" and the linetypes of the
        ''' active drawing.</summary>
        Public Class AcLineTypeConverter
            Inherits UITypeEditor
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.DropDown
            End Function
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                ' Without the grid's editor service or an open drawing, no list can be shown, so
                ' the value is returned unchanged.
                Dim svc = TryCast(provider?.GetService(GetType(Windows.Forms.Design.IWindowsFormsEditorService)), Windows.Forms.Design.IWindowsFormsEditorService)
                Dim db As Database = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument?.Database
                If svc Is Nothing OrElse db Is Nothing Then Return value
                Dim lst As New ListBox
                ' The two fixed entries come first, and the table's own ByLayer and ByBlock
                ' records are skipped below, so each appears only once.
                lst.Items.AddRange({"byLayer", "byBlock"})
                ' The transaction only reads and is never committed, so disposing it leaves the
                ' drawing unchanged.
                Using tr As Transaction = db.TransactionManager.StartTransaction
                    For Each id As ObjectId In CType(tr.GetObject(db.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
                        Dim n As String = CType(tr.GetObject(id, OpenMode.ForRead), LinetypeTableRecord).Name
                        If Not n.Equals("byLayer", StringComparison.OrdinalIgnoreCase) AndAlso Not n.Equals("byBlock", StringComparison.OrdinalIgnoreCase) Then lst.Items.Add(n)
                    Next
                End Using
                ' DropDownControl blocks until the drop-down closes, so closing it on the first
                ' click ends the edit with the clicked item.
                AddHandler lst.Click, Sub() svc.CloseDropDown()
                svc.DropDownControl(lst)
                ' If the drop-down closes without a selection, SelectedItem is Nothing and the old
                ' value is kept. Otherwise the linetype name is returned as a String.
                Return If(lst.SelectedItem, value)
            End Function
        End Class

        ''' <summary>A lineweight as text: "ByLayer", "ByBlock", "Default" or millimetres ("0.25", "0.25 mm");
        ''' the grid lists every lineweight.</summary>
        Public Class AcLineweightConverter
            Inherits EnumConverter
            ''' <summary>
            ''' The base EnumConverter on LineWeight supplies the standard values, so the grid lists
            ''' every LineWeight member.
            ''' </summary>
            Public Sub New()
                MyBase.New(GetType(LineWeight))
            End Sub
            Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
                Dim s As String = TryCast(value, String)
                If s Is Nothing Then Return MyBase.ConvertFrom(context, culture, value)
                s = s.Trim
                If s.Equals("Default", StringComparison.OrdinalIgnoreCase) Then Return LineWeight.ByLineWeightDefault
                Dim mm As Double
                ' Commas become dots, so "0,25" works as well as "0.25". Only a lowercase "mm" is
                ' removed, so "0.25 MM" fails to parse and reaches Enum.Parse.
                If Double.TryParse(s.Replace("mm", "").Replace(",", ".").Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, mm) Then
                    ' Lineweights are stored in hundredths of a millimetre: "0.25 mm" gives 0.25,
                    ' then 25, then LineWeight025. "0.26" gives 26, which is not defined, so it
                    ' throws. "-1" gives -100 and also throws.
                    Dim lw As Integer = CInt(Math.Round(mm * 100))
                    If lw >= 0 AndAlso [Enum].IsDefined(GetType(LineWeight), lw) Then Return CType(lw, LineWeight)
                    Throw New FormatException("'" & s & "' is no lineweight.")
                End If
                ' Named members such as "ByLayer" or "LineWeight050" are matched with case
                ' ignored, and unknown names throw an ArgumentException.
                Return [Enum].Parse(GetType(LineWeight), s, True)
            End Function
            Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
                If destinationType Is GetType(String) AndAlso TypeOf value Is LineWeight Then
                    Dim lw As LineWeight = CType(value, LineWeight)
                    ' Default is tested first because it is also negative and would otherwise be
                    ' written as its member name.
                    If lw = LineWeight.ByLineWeightDefault Then Return "Default"
                    If lw < 0 Then Return lw.ToString
                    ' "/" divides in floating point, so LineWeight035 (35) gives "0.35 mm", which
                    ' ConvertFrom reads back as the same value.
                    Return (CInt(lw) / 100).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " mm"
                End If
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End Function
        End Class

        ''' <summary>Text alignment codes for a String property: vertical L(ower)/M(iddle)/U(pper), then
        ''' horizontal L(eft)/C(entre)/R(ight), chosen from a list.</summary>
        Public Class AcTextAlignmentConverter
            Inherits StringConverter
            ''' <summary>
            ''' StringConverter leaves GetStandardValuesExclusive False, so the grid offers the list
            ''' but still accepts typed text.
            ''' </summary>
            Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
                ' The codes are grouped by vertical position (lower, middle, upper), each followed
                ' by left, centre and right.
                Return New StandardValuesCollection({"LL", "LC", "LR", "ML", "MC", "MR", "UL", "UC", "UR"})
            End Function
        End Class

    End Class

End Module
