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
    Partial Public Class TORTERIOString

        ''' <summary>How often Part occurs in Text (non-overlapping); 0 for an empty Part.</summary>
        Public Shared Function TORTERIO_CharCount(ByVal Text As String, ByVal Part As String) As Integer
            If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Part) Then Return 0
            Return (Text.Length - Text.Replace(Part, "").Length) \ Part.Length
        End Function

    End Class

End Namespace
