' Stand-in for AutoCAD's COM Interop (Autodesk.AutoCAD.Interop, Autodesk.AutoCAD.Interop.Common): the
' interfaces and enums with just the members the layout jobs call. The stand-in has no COM object model,
' so Document.AcadDocument, Application.AcadApplication and Layout.AcadObject give Nothing; the jobs
' that call them are behind the licence check.
Namespace Autodesk.AutoCAD.Interop.Common

    Public Enum AcActiveSpace
        acPaperSpace = 0
        acModelSpace = 1
    End Enum
    Public Enum AcRegenType
        acActiveViewport = 0
        acAllViewports = 1
    End Enum
    Public Enum AcPlotRotation
        ac0degrees = 0
        ac90degrees = 1
        ac180degrees = 2
        ac270degrees = 3
    End Enum
    Public Enum AcPlotPaperUnits
        acInches = 0
        acMillimeters = 1
        acPixels = 2
    End Enum
    Public Enum AcPlotType
        acDisplay = 0
        acExtents = 1
        acLimits = 2
        acView = 3
        acWindow = 4
        acLayout = 5
    End Enum

    Public Interface AcadLayout
        Sub RefreshPlotDeviceInfo()
        Property ConfigName As String
        Function GetCanonicalMediaNames() As Object
        Function GetLocaleMediaName(name As String) As String
        Property CanonicalMediaName As String
        Sub GetPaperSize(ByRef Width As Double, ByRef Height As Double)
        Property PlotRotation As AcPlotRotation
        Property PaperUnits As AcPlotPaperUnits
        Property PlotWithLineweights As Boolean
        Property PlotType As AcPlotType
        Property StyleSheet As String
        Property PlotWithPlotStyles As Boolean
        Sub GetPaperMargins(ByRef LowerLeft As Object, ByRef UpperRight As Object)
        Property PlotOrigin As Object
        Sub Delete()
    End Interface

    Public Interface AcadPViewport
        Property Layer As String
        Sub Display(bStatus As Boolean)
        Property ViewportOn As Boolean
        Property DisplayLocked As Boolean
        Property CustomScale As Double
        ReadOnly Property Handle As String
    End Interface

    Public Interface AcadLayer
        Property Name As String
    End Interface
    Public Interface AcadLayers
        Function Item(Index As Object) As AcadLayer
        Function Add(Name As String) As AcadLayer
    End Interface
    Public Interface AcadPaperSpace
        Function AddPViewport(Center As Object, Width As Double, Height As Double) As AcadPViewport
    End Interface

End Namespace

Namespace Autodesk.AutoCAD.Interop

    Public Interface AcadPreferencesDisplay
        Property LayoutShowPlotSetup As Boolean
        Property LayoutCreateViewport As Boolean
    End Interface
    Public Interface AcadPreferencesFiles
        Property PrinterConfigPath As String
    End Interface
    Public Interface AcadPreferences
        ReadOnly Property Display As AcadPreferencesDisplay
        ReadOnly Property Files As AcadPreferencesFiles
    End Interface

    Public Interface IAcadApplication
        ReadOnly Property Preferences As AcadPreferences
        Sub ZoomWindow(LowerLeft As Object, UpperRight As Object)
        Sub ZoomExtents()
    End Interface
    Public Interface AcadApplication
        Inherits IAcadApplication
    End Interface

    Public Interface AcadDocument
        ReadOnly Property Application As AcadApplication
        Function GetVariable(Name As String) As Object
        Sub SetVariable(Name As String, Value As Object)
        Property ActiveSpace As Common.AcActiveSpace
        Property ActiveLayout As Common.AcadLayout
        Sub Regen(WhichViewports As Common.AcRegenType)
        ReadOnly Property PaperSpace As Common.AcadPaperSpace
        ReadOnly Property Layers As Common.AcadLayers
        Property MSpace As Boolean
        Property ActivePViewport As Common.AcadPViewport
    End Interface

End Namespace
