' Stand-in for AutoCAD's interactive prompts (Autodesk.AutoCAD.EditorInput): entity picks and points.
' Each prompt writes its message to standard output and reads its answer as one line of standard input
' (echoed after the message, as the command line shows it):
'   1A5        the entity with that handle (hex)
'   102>1A5    a nested pick: the handles from the outermost block reference down to the picked entity
'   5,5[,0]    a point (in the current UCS)
'   (empty)    Enter: PromptStatus.None
'   cancel     or the end of the input: PromptStatus.Cancel
' An answer that names no entity, is no point or is of a class the prompt does not allow gets a message
' and the prompt asks again, as AutoCAD does.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Class PromptOptions
        Public Property Message As String
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Friend RejectMessage As String = ""
        Friend Allowed As New List(Of Tuple(Of Type, Boolean))
        ''' <summary>False: a pick on a locked layer is refused.</summary>
        Public Property AllowObjectOnLockedLayer As Boolean = True
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        Public Sub SetRejectMessage(message As String)
            RejectMessage = message
        End Sub
        Public Sub AddAllowedClass(type As Type, exactMatch As Boolean)
            Allowed.Add(Tuple.Create(type, exactMatch))
        End Sub
    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions
        ''' <summary>False: Enter is refused and the prompt asks again.</summary>
        Public Property AllowNone As Boolean = True
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Property UseBasePoint As Boolean
        Public Property BasePoint As Point3d
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Friend Sub New(answer As String)
            Status = If(answer Is Nothing, PromptStatus.Cancel, If(answer = "", PromptStatus.None, PromptStatus.OK))
        End Sub
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(answer As String, id As ObjectId)
            MyBase.New(answer)
            ObjectId = id
        End Sub
    End Class

    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult
        Private ReadOnly Containers As ObjectId()
        Friend Sub New(answer As String, id As ObjectId, containers As ObjectId())
            MyBase.New(answer, id)
            Me.Containers = containers
        End Sub
        ''' <summary>The block references holding the picked entity, innermost first.</summary>
        Public Function GetContainers() As ObjectId()
            Return Containers
        End Function
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Point3d
        Friend Sub New(answer As String, value As Point3d)
            MyBase.New(answer)
            Me.Value = value
        End Sub
    End Class

    Partial Public Class Editor

        ''' <summary>Writes the message and reads answers until one is accepted (refusal gives Nothing for
        ''' it, else the message to show); the answer, "" for Enter, Nothing for cancel.</summary>
        Private Function Ask(message As String, refusal As Func(Of String, String)) As String
            Do
                Console.Out.Write(message)
                Dim a = Console.In.ReadLine()
                Console.Out.WriteLine(If(a, ""))
                If a Is Nothing OrElse a.Trim().Equals("cancel", StringComparison.OrdinalIgnoreCase) Then Return Nothing
                a = a.Trim()
                Dim no = If(a = "", Nothing, refusal(a))
                If no Is Nothing Then Return a
                Console.Out.WriteLine(no)
            Loop
        End Function

        ''' <summary>The entities of a handle path, outermost first; Nothing when a handle names none.</summary>
        Private Function Picked(answer As String) As List(Of Entity)
            Dim r As New List(Of Entity)
            For Each h In answer.Split(">"c)
                Dim v As Long
                If Not Long.TryParse(h.Trim(), Globalization.NumberStyles.HexNumber, Nothing, v) Then Return Nothing
                Dim e = Doc.Database.Objects.OfType(Of Entity).FirstOrDefault(Function(x) x.HandleValue = v AndAlso Not x.ErasedFlag)
                If e Is Nothing Then Return Nothing
                r.Add(e)
            Next
            Return r
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function
        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Dim a = Ask(options.Message, Function(s)
                                             Dim p = Picked(s)
                                             If p Is Nothing OrElse p.Count <> 1 Then Return "*Invalid selection*"
                                             If Not options.AllowObjectOnLockedLayer AndAlso CType(p(0).LayerId.Obj, LayerTableRecord).IsLocked Then Return "*On locked layer*"
                                             If options.Allowed.Count = 0 OrElse options.Allowed.Any(Function(c) If(c.Item2, p(0).GetType() Is c.Item1, c.Item1.IsInstanceOfType(p(0)))) Then Return Nothing
                                             Return options.RejectMessage
                                         End Function)
            Return New PromptEntityResult(a, If(String.IsNullOrEmpty(a), ObjectId.Null, Picked(a)(0).ObjectId))
        End Function

        Public Function GetNestedEntity(message As String) As PromptNestedEntityResult
            Return GetNestedEntity(New PromptNestedEntityOptions(message))
        End Function
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Dim a As String
            Do
                a = Ask(options.Message, Function(s) If(Picked(s) Is Nothing, "*Invalid selection*", Nothing))
            Loop While a IsNot Nothing AndAlso a = "" AndAlso Not options.AllowNone
            Dim p = If(String.IsNullOrEmpty(a), New List(Of Entity), Picked(a)).Select(Function(e) e.ObjectId).ToList()
            Return New PromptNestedEntityResult(a, p.LastOrDefault(), p.Take(p.Count - 1).Reverse().ToArray())
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim a = Ask(options.Message, Function(s) If(ParsePoint(s).HasValue, Nothing, "Invalid point."))
            Return New PromptPointResult(a, If(String.IsNullOrEmpty(a), Point3d.Origin, ParsePoint(a).Value))
        End Function

        ''' <summary>"x,y" or "x,y,z"; Nothing for anything else.</summary>
        Private Shared Function ParsePoint(s As String) As Point3d?
            Dim c = s.Split(","c)
            Dim d(2) As Double
            If c.Length < 2 OrElse c.Length > 3 Then Return Nothing
            For i = 0 To c.Length - 1
                If Not Double.TryParse(c(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d(i)) Then Return Nothing
            Next
            Return New Point3d(d)
        End Function

    End Class

End Namespace
