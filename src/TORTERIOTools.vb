Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>The message log: every message is written to the log (standard output) with its type.</summary>
    Public Class TORTERIOMessaging

        Public Enum MsgTypes
            [Default] = 0
            Undefined
            LogOnly
            Info
            Common
            Any
            All
            mtWarning
            ApplicationWarning
            MsgError
            Err
            [Error]
            Fehler
            Exception
            ApplicationError
            DebugInfoError
            Err_TaskFailedButProgramCanContinue
            Critical
            vbCritical
            MsgErrorFatal
        End Enum

        ''' <summary>Every message of this run, as it was written.</summary>
        Public Shared ReadOnly Messages As New List(Of String)

        Public Shared Sub MessageAdd2(ByVal Message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.Default, Optional ByVal ShowDialog As Boolean = False, Optional ByVal Owner As Object = Nothing)
            Dim line As String = "[" & MsgType.ToString & "] " & Message
            If ex IsNot Nothing Then line &= " (" & ex.Message & ")"
            Messages.Add(line)
            Console.Out.WriteLine(line)
        End Sub

        ''' <summary>Logs the message with the name of the step or function it comes from.</summary>
        Public Shared Sub MessageAdd(ByVal Message As String, ByVal Source As String, Optional ByVal ex As Exception = Nothing, Optional ByVal MsgType As MsgTypes = MsgTypes.Default, Optional ByVal ShowDialog As Boolean = False, Optional ByVal Owner As Object = Nothing)
            MessageAdd2(Source & ": " & Message, ex, MsgType, ShowDialog, Owner)
        End Sub

    End Class

    ''' <summary>String helpers.</summary>
    Public Class TORTERIOString

        ''' <summary>How often Part occurs in Text (non-overlapping); 0 for an empty Part.</summary>
        Public Shared Function TORTERIO_CharCount(ByVal Text As String, ByVal Part As String) As Integer
            If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Part) Then Return 0
            Return (Text.Length - Text.Replace(Part, "").Length) \ Part.Length
        End Function

        ''' <summary>The part Index (0-based) of Text split at Separator; "" when there is no such part.</summary>
        Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
            Dim parts As String() = If(Text, "").Split({Separator}, StringSplitOptions.None)
            Return If(Index >= 0 AndAlso Index < parts.Length, parts(Index), "")
        End Function

        ''' <summary>The text between the Index-th (0-based) OpenMark and the CloseMark after it, with
        ''' the marks when WithMarks; "" when there is none.</summary>
        Public Shared Function TORTERIO_StringPart2(ByVal Text As String, ByVal Index As Integer, ByVal OpenMark As String, ByVal CloseMark As String, ByVal WithMarks As Boolean) As String
            Dim start As Integer = -1
            For i As Integer = 0 To Index
                start = Text.IndexOf(OpenMark, start + 1, StringComparison.Ordinal)
                If start < 0 Then Return ""
            Next
            Dim close As Integer = Text.IndexOf(CloseMark, start + OpenMark.Length, StringComparison.Ordinal)
            If close < 0 Then Return ""
            If WithMarks Then Return Text.Substring(start, close + CloseMark.Length - start)
            Return Text.Substring(start + OpenMark.Length, close - start - OpenMark.Length)
        End Function

    End Class

End Namespace
