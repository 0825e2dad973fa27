' Stand-in for AutoCAD's jigs (Autodesk.AutoCAD.EditorInput, Autodesk.AutoCAD.GraphicsInterface). Nothing
' is drawn: Editor.Drag asks the jig's sampler once, as if the user had clicked, and each Acquire* of the
' sampler writes its message and reads its answer as one line of standard input (stubs/README.md):
'   point      x,y[,z] (current UCS; the jig gets it in world coordinates)
'   angle      degrees, or a point: the direction from the base point
'   distance   a number, or a point: the distance from the base point
'   (empty)    Enter: PromptStatus.None;  cancel, or the end of the input: PromptStatus.Cancel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum SamplerStatus
        OK = 0
        NoChange = 1
        Cancel = 2
    End Enum

    <Flags> Public Enum UserInputControls
        [Default] = 0
        NoZeroResponseAccepted = 1
        NoNegativeResponseAccepted = 2
        NullResponseAccepted = 4
        Accept3dCoordinates = 128
        GovernedByUCSDetect = 4096
    End Enum

    Public MustInherit Class JigPromptOptions
        Public Property Message As String
        Public Property UserInputControls As UserInputControls
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
        Protected Sub New(message As String)
            Me.Message = message
        End Sub
    End Class
    Public Class JigPromptPointOptions
        Inherits JigPromptOptions
        Public Sub New(Optional message As String = "")
            MyBase.New(message)
        End Sub
    End Class
    Public Class JigPromptAngleOptions
        Inherits JigPromptOptions
        Public Sub New(Optional message As String = "")
            MyBase.New(message)
        End Sub
    End Class
    Public Class JigPromptDistanceOptions
        Inherits JigPromptOptions
        Public Sub New(Optional message As String = "")
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptDoubleResult
        Inherits PromptResult
        Public ReadOnly Property Value As Double
        Friend Sub New(answer As String, value As Double)
            MyBase.New(answer)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>What the sampler asks the user; the last answer is the result of Editor.Drag.</summary>
    Public Class JigPrompts
        Private ReadOnly Ed As Editor
        Friend Last As PromptResult
        Friend Sub New(ed As Editor)
            Me.Ed = ed
        End Sub
        Public Function AcquirePoint(options As JigPromptPointOptions) As PromptPointResult
            Dim r = Ed.GetPoint(New PromptPointOptions(options.Message))
            Last = New PromptPointResult(Answer(r), r.Value.TransformBy(Ed.CurrentUserCoordinateSystem))
            Return Last
        End Function
        Public Function AcquireAngle(options As JigPromptAngleOptions) As PromptDoubleResult
            Last = Ed.AcquireNumber(options, Function(p) Math.Atan2(p.Y - options.BasePoint.Y, p.X - options.BasePoint.X), Math.PI / 180)
            Return Last
        End Function
        Public Function AcquireDistance(options As JigPromptDistanceOptions) As PromptDoubleResult
            Last = Ed.AcquireNumber(options, Function(p) p.DistanceTo(options.BasePoint), 1)
            Return Last
        End Function
        Private Shared Function Answer(r As PromptResult) As String
            Return If(r.Status = PromptStatus.Cancel, Nothing, If(r.Status = PromptStatus.None, "", "ok"))
        End Function
    End Class

    Public MustInherit Class Jig
        Protected MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Friend Function Sample(prompts As JigPrompts) As SamplerStatus
            Return Sampler(prompts)
        End Function
        ''' <summary>Brings the jig's entities up to date after a sample.</summary>
        Friend MustOverride Sub Refresh()
    End Class

    Public MustInherit Class EntityJig
        Inherits Jig
        Protected ReadOnly Property Entity As Entity
        Protected Sub New(entity As Entity)
            Me.Entity = entity
        End Sub
        Protected MustOverride Function Update() As Boolean
        Friend Overrides Sub Refresh()
            Update()
        End Sub
    End Class

    Public MustInherit Class DrawJig
        Inherits Jig
        Protected MustOverride Function WorldDraw(draw As GraphicsInterface.WorldDraw) As Boolean
        Friend Overrides Sub Refresh()
            WorldDraw(New GraphicsInterface.WorldDraw)
        End Sub
    End Class

    Partial Public Class Editor

        ''' <summary>One sample of the jig, as the user's click: the sampler's answer; after an
        ''' accepted sample the jig's entities are brought up to date.</summary>
        Public Function Drag(jig As Jig) As PromptResult
            Dim p As New JigPrompts(Me)
            Dim s = jig.Sample(p)
            If s = SamplerStatus.Cancel OrElse p.Last Is Nothing Then Return New PromptResult(Nothing)
            If p.Last.Status = PromptStatus.OK Then jig.Refresh()
            Return p.Last
        End Function

        ''' <summary>A number typed (times unit), or a point turned into one by fromPoint.</summary>
        Friend Function AcquireNumber(options As JigPromptOptions, fromPoint As Func(Of Point3d, Double), unit As Double) As PromptDoubleResult
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim d As Double
            Dim a = Ask(options.Message, Function(s) If(Double.TryParse(s, Globalization.NumberStyles.Float, inv, d) OrElse (options.UseBasePoint AndAlso ParsePoint(s).HasValue), Nothing, "Requires a number" & If(options.UseBasePoint, " or a point.", ".")))
            If String.IsNullOrEmpty(a) Then Return New PromptDoubleResult(a, 0)
            Return New PromptDoubleResult(a, If(Double.TryParse(a, Globalization.NumberStyles.Float, inv, d), d * unit, fromPoint(ParsePoint(a).Value.TransformBy(CurrentUserCoordinateSystem))))
        End Function

    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

    ''' <summary>The jig's drawing: the stand-in draws nothing.</summary>
    Public Class WorldDraw
        Public ReadOnly Property Geometry As New WorldGeometry
    End Class
    Public Class WorldGeometry
        Public Function Draw(drawable As DatabaseServices.Entity) As Boolean
            Return True
        End Function
        Public Function PushModelTransform(m As Geometry.Matrix3d) As Boolean
            Return True
        End Function
        Public Function PopModelTransform() As Boolean
            Return True
        End Function
    End Class

End Namespace
