Imports System.ComponentModel
Imports System.Drawing.Design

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
