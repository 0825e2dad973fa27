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
        ''' <summary>Raised for every command sent with SendStringToExecute.</summary>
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

        ''' <summary>Writes the text to the command line as AutoCAD would echo it and raises the
        ''' command or LISP events; the command itself is not executed.</summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Console.Out.WriteLine("Command: " & command.Replace(vbCr, "⏎").Replace(vbLf, "⏎"))
            Dim name = command.Trim().Split(" "c, vbCr(0), vbLf(0))(0)
            If name.StartsWith("(") Then
                RaiseEvent LispWillStart(Me, New LispWillStartEventArgs(command))
                RaiseEvent LispEnded(Me, EventArgs.Empty)
            Else
                Dim e As New CommandEventArgs(name.TrimStart("_"c, "."c, "-"c).ToUpperInvariant())
                RaiseEvent CommandWillStart(Me, e)
                RaiseEvent CommandEnded(Me, e)
            End If
        End Sub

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
        Public Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The application as the core library names it: the same documents.</summary>
    Public NotInheritable Class Application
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
