''' <summary>A dialog to edit a longer text, one entry a line: the text box above an OK button "cmdOK" at the
''' right of the bottom row.</summary>
Public Class F_TextEditor
    Inherits Form

    Private ReadOnly txtContent As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New()
        Width = 400 : Height = 300
        Dim cmdOK As New Button With {.Name = "cmdOK", .Text = "OK", .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.OK}
        cmdOK.Location = New System.Drawing.Point(ClientSize.Width - cmdOK.Width - 2, ClientSize.Height - cmdOK.Height - 2)
        txtContent.Size = New System.Drawing.Size(ClientSize.Width, cmdOK.Top - 2)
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
