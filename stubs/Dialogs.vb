' Stand-in for Visual Basic's MsgBox dialog, which would wait for a person: it shows the text on
' standard output, as the alert dialog does, and answers OK. Being a module of the global namespace,
' it is found before the project's import of Microsoft.VisualBasic.
Public Module Dialogs
    Public Function MsgBox(Prompt As Object) As MsgBoxResult
        Console.Out.WriteLine("[msgbox] " & CStr(Prompt))
        Return MsgBoxResult.Ok
    End Function
End Module
