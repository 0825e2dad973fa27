Imports System.ComponentModel
Imports System.Drawing.Design
Imports Autodesk.AutoCAD.DatabaseServices

Partial Public Module CBoxToolsCAD

    ''' <summary>The property grid's converters and editors named in the script objects' attributes.</summary>
    Partial Public Class CBoxTypeConverters

        ''' <summary>Editor of a file name: an open-file dialog for configuration lists (*.cfg, *.txt, *.csv).</summary>
        Public Class FileSelectTypeEditor_CFG_OPEN
            Inherits UITypeEditor
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using dlg As New OpenFileDialog With {.Filter = "CFG (*.cfg;*.txt;*.csv)|*.cfg;*.txt;*.csv", .FileName = CStr(value)}
                    Return If(dlg.ShowDialog() = DialogResult.OK, dlg.FileName, value)
                End Using
            End Function
        End Class

        ''' <summary>Editor of a file name: an open-file dialog for drawings (*.dwg).</summary>
        Public Class FileSelectTypeEditor_DWG_OPEN
            Inherits UITypeEditor
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using dlg As New OpenFileDialog With {.Filter = "DWG (*.dwg)|*.dwg", .FileName = CStr(value)}
                    Return If(dlg.ShowDialog() = DialogResult.OK, dlg.FileName, value)
                End Using
            End Function
        End Class

        ''' <summary>The drawing file versions by the names a user picks ("AutoCAD 2018", ...); the
        ''' version's own name (AC1032, Current) is taken too.</summary>
        Public Class AcFileVersionConverter
            Inherits TypeConverter
            Private Shared ReadOnly Names As New Dictionary(Of String, DwgVersion) From {
                {"AutoCAD 2000", DwgVersion.AC1015}, {"AutoCAD 2004", DwgVersion.AC1018}, {"AutoCAD 2007", DwgVersion.AC1021},
                {"AutoCAD 2010", DwgVersion.AC1024}, {"AutoCAD 2013", DwgVersion.AC1027}, {"AutoCAD 2018", DwgVersion.AC1032}}
            Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
                Return New StandardValuesCollection(Names.Values.ToArray)
            End Function
            Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
                Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
            End Function
            Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As Globalization.CultureInfo, ByVal value As Object) As Object
                If Not TypeOf value Is String Then Return MyBase.ConvertFrom(context, culture, value)
                Dim name = Names.Keys.FirstOrDefault(Function(k) k.Equals(CStr(value).Trim, StringComparison.OrdinalIgnoreCase))
                Return If(name IsNot Nothing, Names(name), [Enum].Parse(GetType(DwgVersion), CStr(value).Trim, True))
            End Function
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
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using frm As New Form With {.Text = context?.PropertyDescriptor?.DisplayName, .Width = 400, .Height = 300}
                    Dim txt As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = CStr(value)}
                    Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
                    frm.Controls.Add(txt)
                    frm.Controls.Add(ok)
                    Return If(frm.ShowDialog() = DialogResult.OK, txt.Text, value)
                End Using
            End Function
        End Class

        ''' <summary>Text alignment codes for a String property: vertical L(ower)/M(iddle)/U(pper), then
        ''' horizontal L(eft)/C(entre)/R(ight), chosen from a list.</summary>
        Public Class AcTextAlignmentConverter
            Inherits StringConverter
            Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
                Return True
            End Function
            Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
                Return New StandardValuesCollection({"LL", "LC", "LR", "ML", "MC", "MR", "UL", "UC", "UR"})
            End Function
        End Class

    End Class

End Module
