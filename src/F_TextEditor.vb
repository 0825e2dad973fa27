''' <summary>A dialog to edit a longer text, one entry a line: the text box and an OK button "cmdOK".</summary>
Public Class F_TextEditor
    Inherits Form

    Private ReadOnly txtContent As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

    Public Sub New()
        Width = 400 : Height = 300
        Dim cmdOK As New Button With {.Name = "cmdOK", .Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Controls.Add(txtContent)
        Controls.Add(cmdOK)
        AcceptButton = cmdOK
    End Sub

    Public Property TextContent As String
        Get
            Return txtContent.Text
        End Get
        Set(value As String)
            txtContent.Text = value
        End Set
    End Property

End Class
