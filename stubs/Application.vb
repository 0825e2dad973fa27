' Stand-in for AutoCAD's application, documents and command line (Autodesk.AutoCAD.ApplicationServices,
' Autodesk.AutoCAD.EditorInput): the command line is standard output, the user's answers are the lines
' of standard input (stubs/README.md). No AutoCAD command or LISP is executed.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Private Shared ReadOnly pDocs As New DocumentCollection
        Private Shared ReadOnly SysVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"CMDECHO", 1S}, {"FILEDIA", 1S}, {"ATTREQ", 1S}, {"ATTDIA", 1S}, {"OSMODE", 0S}, {"CLAYER", "0"}, {"DWGPREFIX", ""}, {"DWGNAME", ""}}

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return pDocs
            End Get
        End Property
        Public Shared Function GetSystemVariable(name As String) As Object
            If Not SysVars.ContainsKey(name) Then Throw New Exception(ErrorStatus.InvalidInput, "unknown system variable " & name)
            Return SysVars(name)
        End Function
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            SysVars(name) = value
        End Sub
        ''' <summary>The stand-in's own: what AutoCAD does when it gets control back. Runs the queued
        ''' command-line input of every document, then raises Idle; True when there was input to run.</summary>
        Public Shared Function RunCommandLine() As Boolean
            Dim ran = False
            For Each d In pDocs
                ran = d.RunInput() OrElse ran
            Next
            Core.Application.OnIdle()
            Return ran
        End Function
        ''' <summary>The COM application object; the stand-in has none (stubs/Interop.vb).</summary>
        Public Shared ReadOnly Property AcadApplication As Object = Nothing
        Public Shared Sub ShowAlertDialog(message As String)
            Console.Out.WriteLine("[alert] " & message)
        End Sub
    End Class

    Public Class DocumentCollection
        Implements IEnumerable(Of Document)
        Private ReadOnly Docs As New List(Of Document)
        Private pActive As Document

        Public Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
            Set(value As Document)
                pActive = value
                If value IsNot Nothing Then HostApplicationServices.WorkingDatabase = value.Database
            End Set
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Docs.Count
            End Get
        End Property
        ''' <summary>Opens a drawing file of the stand-in's format and makes it the active document.</summary>
        Public Function Open(fileName As String, Optional forReadOnly As Boolean = False, Optional password As String = "") As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            Return AddDocument(db)
        End Function
        Public Function Add(templateFileName As String) As Document
            Dim db As New Database(True, False)
            If Not String.IsNullOrEmpty(templateFileName) AndAlso IO.File.Exists(templateFileName) Then db.ReadDwgFile(templateFileName, IO.FileShare.Read, True, "")
            Return AddDocument(db)
        End Function
        Friend Function AddDocument(db As Database) As Document
            Dim d As New Document(db)
            Docs.Add(d)
            MdiActiveDocument = d
            Return d
        End Function
        Friend Sub Remove(d As Document)
            Docs.Remove(d)
            If pActive Is d Then MdiActiveDocument = Docs.LastOrDefault()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return Docs.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Private ReadOnly pDb As Database
        Private ReadOnly pEd As EditorInput.Editor
        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler
        Public Event LispWillStart As LispWillStartEventHandler
        Public Event LispEnded As EventHandler

        Friend Sub New(db As Database)
            pDb = db
            pEd = New EditorInput.Editor(Me)
        End Sub
        Public ReadOnly Property Database As Database
            Get
                Return pDb
            End Get
        End Property
        Public ReadOnly Property Editor As EditorInput.Editor
            Get
                Return pEd
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return pDb.Filename
            End Get
        End Property
        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property TransactionManager As DatabaseServices.TransactionManager
            Get
                Return pDb.TransactionManager
            End Get
        End Property
        ''' <summary>The COM document object; the stand-in has none (stubs/Interop.vb).</summary>
        Public ReadOnly Property AcadDocument As Object = Nothing
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        ''' <summary>Queues the text for the command line, as AutoCAD does: it runs when the host gets
        ''' control back (Application.RunCommandLine), after the calling code has returned.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            pInput &= command
        End Sub

        Public Event CommandCancelled As CommandEventHandler
        Public Event LispCancelled As EventHandler
        Private pInput As String = ""
        Private pLisp As String = Nothing

        ''' <summary>The global name of the command that waits for input; "" when none runs.</summary>
        Public ReadOnly Property CommandInProgress As String = ""

        ''' <summary>The command processor: takes the queued input line by line (each ended by CR or LF),
        ''' shows it and raises the events; nothing is executed. On an empty command line a line is a
        ''' command (CommandWillStart) or, starting with "(", a LISP expression read until its
        ''' parentheses balance (LispWillStart, LispEnded). A command takes the lines that follow as
        ''' its input and ends at an empty line (ENTER: CommandEnded). Ctrl+C or ESC cancels
        ''' (CommandCancelled, LispCancelled). Back on an empty command line the editor raises
        ''' EnteringQuiescentState. A line without its CR or LF waits for more input.</summary>
        Friend Function RunInput() As Boolean
            Dim ran = False
            While pInput <> ""
                Dim i = pInput.IndexOfAny({ControlChars.Cr, ControlChars.Lf, ChrW(3), ChrW(27)})
                If i < 0 Then Exit While
                Dim line = pInput.Substring(0, i), ends = pInput(i)
                pInput = pInput.Substring(i + 1)
                ran = True
                If ends = ChrW(3) OrElse ends = ChrW(27) Then
                    If CommandInProgress <> "" OrElse pLisp IsNot Nothing Then Console.Out.WriteLine("*Cancel*")
                    If CommandInProgress <> "" Then
                        Dim e As New CommandEventArgs(CommandInProgress)
                        _CommandInProgress = ""
                        RaiseEvent CommandCancelled(Me, e)
                        pEd.OnQuiescent()
                    ElseIf pLisp IsNot Nothing Then
                        pLisp = Nothing
                        RaiseEvent LispCancelled(Me, EventArgs.Empty)
                        pEd.OnQuiescent()
                    End If
                ElseIf pLisp IsNot Nothing OrElse (CommandInProgress = "" AndAlso line.TrimStart().StartsWith("(")) Then
                    Console.Out.WriteLine(If(pLisp Is Nothing, "Command: ", "    ") & line)
                    If pLisp Is Nothing Then RaiseEvent LispWillStart(Me, New LispWillStartEventArgs(line))
                    pLisp &= line & vbLf
                    Dim depth = 0, quoted = False
                    For Each c In pLisp
                        If c = """"c Then quoted = Not quoted
                        If Not quoted AndAlso c = "("c Then depth += 1
                        If Not quoted AndAlso c = ")"c Then depth -= 1
                    Next
                    If depth <= 0 Then
                        pLisp = Nothing
                        RaiseEvent LispEnded(Me, EventArgs.Empty)
                        If CommandInProgress = "" Then pEd.OnQuiescent()
                    End If
                ElseIf CommandInProgress <> "" Then
                    Console.Out.WriteLine("    " & If(line = "", "<ENTER>", line))
                    If line = "" Then
                        Dim e As New CommandEventArgs(CommandInProgress)
                        _CommandInProgress = ""
                        RaiseEvent CommandEnded(Me, e)
                        pEd.OnQuiescent()
                    End If
                ElseIf line.Trim() <> "" Then
                    Console.Out.WriteLine("Command: " & line)
                    _CommandInProgress = line.Trim().TrimStart("_"c, "."c, "-"c, "'"c).ToUpperInvariant()
                    RaiseEvent CommandWillStart(Me, New CommandEventArgs(CommandInProgress))
                End If
            End While
            Return ran
        End Function

        Public Sub CloseAndDiscard()
            Application.DocumentManager.Remove(Me)
        End Sub
        Public Sub CloseAndSave(fileName As String)
            pDb.SaveAs(fileName, pDb.OriginalFileVersion)
            Application.DocumentManager.Remove(Me)
        End Sub
    End Class

    Public Class CommandEventArgs
        Inherits EventArgs
        Public ReadOnly Property GlobalCommandName As String
        Public Sub New(name As String)
            GlobalCommandName = name
        End Sub
    End Class
    Public Delegate Sub CommandEventHandler(sender As Object, e As CommandEventArgs)

    Public Class LispWillStartEventArgs
        Inherits EventArgs
        Public ReadOnly Property FirstLine As String
        Public Sub New(line As String)
            FirstLine = line
        End Sub
    End Class
    Public Delegate Sub LispWillStartEventHandler(sender As Object, e As LispWillStartEventArgs)

End Namespace

Namespace Autodesk.AutoCAD.Internal
    ''' <summary>The command line's helpers: there is no view to focus or prompt to redisplay here.</summary>
    Public NotInheritable Class Utils
        Public Shared Sub SetFocusToDwgView()
        End Sub
        Public Shared Sub PostCommandPrompt()
        End Sub
        ''' <summary>The newest entity of the working drawing's layouts (not inside a block definition).</summary>
        Public Shared Function EntLast() As ObjectId
            Dim e = HostApplicationServices.WorkingDatabase.Objects.OfType(Of Entity).LastOrDefault(Function(x) Not x.ErasedFlag AndAlso TypeOf x.OwnerObj Is BlockTableRecord AndAlso DirectCast(x.OwnerObj, BlockTableRecord).IsLayout)
            Return If(e Is Nothing, ObjectId.Null, e.ObjectId)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
        Keyword = -5005
        Modeless = 5027
        Other = 5028
    End Enum

    ''' <summary>The command line of a document: messages go to standard output, answers come from
    ''' standard input one line each.</summary>
    Partial Public Class Editor
        Private ReadOnly Doc As ApplicationServices.Document
        Friend Sub New(doc As ApplicationServices.Document)
            Me.Doc = doc
        End Sub
        Public ReadOnly Property Document As ApplicationServices.Document
            Get
                Return Doc
            End Get
        End Property
        Public Sub WriteMessage(message As String, ParamArray args As Object())
            Console.Out.Write(If(args Is Nothing OrElse args.Length = 0, message, String.Format(message, args)))
        End Sub
        Public Sub Regen()
            Console.Out.WriteLine("Regenerating model.")
        End Sub
        Public Sub UpdateScreen()
        End Sub
        ''' <summary>Raised when the command line is back to waiting for a command.</summary>
        Public Event EnteringQuiescentState As EventHandler
        Friend Sub OnQuiescent()
            RaiseEvent EnteringQuiescentState(Me, EventArgs.Empty)
        End Sub
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
        ''' <summary>The view shown; nothing is drawn, so it is only kept.</summary>
        Private pView As ViewTableRecord
        Public Sub SetCurrentView(view As ViewTableRecord)
            pView = view
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The application as the core library names it: the same documents.</summary>
    Public NotInheritable Class Application
        ''' <summary>Raised each time the host has run the queued command-line input and waits.</summary>
        Public Shared Event Idle As EventHandler
        Friend Shared Sub OnIdle()
            RaiseEvent Idle(Nothing, EventArgs.Empty)
        End Sub
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return ApplicationServices.Application.DocumentManager
            End Get
        End Property
        Public Shared Function GetSystemVariable(name As String) As Object
            Return ApplicationServices.Application.GetSystemVariable(name)
        End Function
        Public Shared Sub SetSystemVariable(name As String, value As Object)
            ApplicationServices.Application.SetSystemVariable(name, value)
        End Sub
    End Class

End Namespace
