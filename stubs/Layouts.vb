' Stand-in for AutoCAD's layouts and paper-space viewports (Autodesk.AutoCAD.DatabaseServices Layout,
' LayoutManager, Viewport, LayerViewportProperties; Editor.ActiveViewportId): a layout names its
' paper-space block; a viewport keeps its view and its frozen layers; a layer keeps its colour per
' viewport. Nothing is drawn or plotted.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A layout tab: its name, tab order and the block of its space ("Model": *Model_Space).</summary>
    Public Class Layout
        Inherits DBObject
        <Dwg> Public Property LayoutName As String = ""
        <Dwg> Public Property TabOrder As Integer
        <Dwg(Table:="BlockTableId")> Public Property BlockTableRecordId As ObjectId
        Public ReadOnly Property ModelType As Boolean
            Get
                Return BlockTableRecordId.Obj IsNot Nothing AndAlso DirectCast(BlockTableRecordId.Obj, BlockTableRecord).Name = BlockTableRecord.ModelSpace
            End Get
        End Property
        ''' <summary>The layout's COM object; the stand-in has none (stubs/Interop.vb).</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>The layouts of the working drawing.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager

        Private Shared ReadOnly Property Db As Database
            Get
                Return HostApplicationServices.WorkingDatabase
            End Get
        End Property
        Private Shared Function Find(name As String) As Layout
            Return Db.Objects.OfType(Of Layout).FirstOrDefault(Function(l) Not l.ErasedFlag AndAlso l.LayoutName.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The current layout's name; setting it leaves the viewport that was active.</summary>
        Public Property CurrentLayout As String
            Get
                Return Db.Ctab
            End Get
            Set(value As String)
                If Find(value) Is Nothing Then Throw New Exception(ErrorStatus.KeyNotFound, value)
                Db.Ctab = Find(value).LayoutName
                Db.Cvport = ObjectId.Null
            End Set
        End Property
        Public Function GetLayoutId(name As String) As ObjectId
            Return If(Find(name)?.ObjectId, ObjectId.Null)
        End Function
        Public Function LayoutExists(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        ''' <summary>A new layout with an empty paper space (*Paper_Space0, *Paper_Space1, ...), last in the tab order.</summary>
        Public Function CreateLayout(name As String) As ObjectId
            If String.IsNullOrEmpty(name) OrElse Find(name) IsNot Nothing Then Throw New Exception(ErrorStatus.DuplicateRecordName, name)
            Dim bt = Db.TableOf("BlockTableId"), n = 0
            While bt.Has(BlockTableRecord.PaperSpace & n) : n += 1 : End While
            Dim btrId = Db.AddObject(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace & n}, bt)
            Dim l As New Layout With {.LayoutName = name, .TabOrder = Db.Objects.OfType(Of Layout).Where(Function(x) Not x.ErasedFlag).Max(Function(x) x.TabOrder) + 1, .BlockTableRecordId = btrId}
            Return Db.AddObject(l, Nothing)
        End Function

        ''' <summary>Erases the layout, its paper space and what is on it; the model layout and the
        ''' last paper layout stay.</summary>
        Public Sub DeleteLayout(name As String)
            Dim l = Find(name)
            If l Is Nothing Then Throw New Exception(ErrorStatus.KeyNotFound, name)
            If l.ModelType OrElse Db.Objects.OfType(Of Layout).Count(Function(x) Not x.ErasedFlag) <= 2 Then Throw New Exception(ErrorStatus.CannotBeErasedByCaller, name)
            Dim btr = DirectCast(l.BlockTableRecordId.Obj, BlockTableRecord)
            For Each id In btr.Entities : id.Obj.ErasedFlag = True : Next
            btr.ErasedFlag = True : l.ErasedFlag = True
            If Db.Ctab.Equals(l.LayoutName, StringComparison.OrdinalIgnoreCase) Then CurrentLayout = "Model"
        End Sub
    End Class

    ''' <summary>A paper-space viewport: where it sits on the sheet, which part of model space it shows
    ''' and the layers frozen in it.</summary>
    Public Class Viewport
        Inherits Entity
        Friend FrozenLayerIds As New List(Of ObjectId)
        <Dwg> Public Property CenterPoint As Point3d
        <Dwg> Public Property Width As Double
        <Dwg> Public Property Height As Double
        <Dwg> Public Property ViewCenter As Point2d
        <Dwg> Public Property ViewHeight As Double
        <Dwg> Public Property ViewDirection As Vector3d = Vector3d.ZAxis
        <Dwg> Public Property TwistAngle As Double
        <Dwg> Public Property Locked As Boolean
        <Dwg> Public Property [On] As Boolean
        Public Property AnnotationScale As AnnotationScale

        ''' <summary>The frozen layers by name, separated by ';' (the drawing file's form).</summary>
        <Dwg> Friend Property FrozenLayers As String
            Get
                Return String.Join(";", FrozenLayerIds.Where(Function(i) Not i.IsErased).Select(Function(i) DirectCast(i.Obj, LayerTableRecord).Name))
            End Get
            Set(value As String)
                FrozenLayerIds = value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(n) Db.TableOf("LayerTableId").Item(n)).ToList()
            End Set
        End Property

        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            CheckWrite()
            While layerIds.MoveNext()
                Dim id As ObjectId = layerIds.Current
                If Not TypeOf id.Obj Is LayerTableRecord Then Throw New Exception(ErrorStatus.InvalidInput, "not a layer")
                If Not FrozenLayerIds.Contains(id) Then FrozenLayerIds.Add(id)
            End While
        End Sub
        Public Sub ThawLayersInViewport(layerIds As IEnumerator)
            CheckWrite()
            While layerIds.MoveNext() : FrozenLayerIds.Remove(layerIds.Current) : End While
        End Sub
        Public Function GetFrozenLayers() As ObjectIdCollection
            Return New ObjectIdCollection(FrozenLayerIds.Where(Function(i) Not i.IsErased))
        End Function
        Public Function IsLayerFrozenInViewport(layerId As ObjectId) As Boolean
            Return FrozenLayerIds.Contains(layerId)
        End Function
    End Class

    ''' <summary>A layer's settings in one viewport; what is set is written to the layer record.</summary>
    Public Class LayerViewportProperties
        Private ReadOnly Layer As LayerTableRecord, Vp As ObjectId
        Friend Sub New(layer As LayerTableRecord, vp As ObjectId)
            Me.Layer = layer : Me.Vp = vp
        End Sub
        ''' <summary>The colour in the viewport: the override, else the layer's own.</summary>
        Public Property Color As Color
            Get
                Return If(Layer.VpColors.Where(Function(kv) kv.Key = Vp).Select(Function(kv) kv.Value).FirstOrDefault(), Layer.Color)
            End Get
            Set(value As Color)
                Layer.CheckWrite()
                Layer.VpColors.RemoveAll(Function(kv) kv.Key = Vp)
                Layer.VpColors.Add(New KeyValuePair(Of ObjectId, Color)(Vp, value))
            End Set
        End Property
        Public ReadOnly Property IsColorOverridden As Boolean
            Get
                Return Layer.VpColors.Any(Function(kv) kv.Key = Vp)
            End Get
        End Property
    End Class

    ''' <summary>An annotation scale of the drawing, e.g. "1:100".</summary>
    Public Class AnnotationScale
        Inherits ObjectContext
    End Class
    Public Class ObjectContext
        Public Property Name As String = ""
    End Class
    Public Class ObjectContextCollection
        Inherits List(Of ObjectContext)
    End Class
    ''' <summary>The drawing's context collections; the stand-in has the annotation scales.</summary>
    Public Class ObjectContextManager
        Private ReadOnly Scales As New ObjectContextCollection From {New AnnotationScale With {.Name = "1:1"}}
        Public Function GetContextCollection(name As String) As ObjectContextCollection
            Return If(name = "ACDB_ANNOTATIONSCALES", Scales, Nothing)
        End Function
    End Class

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Miles = 3
        Millimeters = 4
        Centimeters = 5
        Meters = 6
        Kilometers = 7
        Yards = 10
        Decimeters = 14
    End Enum
    Public Enum MeasurementValue
        English = 0
        Metric = 1
    End Enum

    Partial Public Class Database
        ''' <summary>The current layout's name (CTAB).</summary>
        <Dwg> Friend Property Ctab As String = "Model"
        ''' <summary>The viewport whose model space is active; none on the model tab or in paper space.</summary>
        <Dwg> Friend Property Cvport As ObjectId
        Public Property Insunits As UnitsValue = UnitsValue.Millimeters
        Public Property Measurement As MeasurementValue = MeasurementValue.Metric
        Public ReadOnly Property ObjectContextManager As New ObjectContextManager
        Public ReadOnly Property Cannoscale As AnnotationScale
            Get
                Return ObjectContextManager.GetContextCollection("ACDB_ANNOTATIONSCALES")(0)
            End Get
        End Property
        ''' <summary>The layouts every drawing has: "Model" and "Layout1".</summary>
        Friend Sub AddDefaultLayouts()
            Dim bt = TableOf("BlockTableId")
            AddObject(New Layout With {.LayoutName = "Model", .TabOrder = 0, .BlockTableRecordId = bt(BlockTableRecord.ModelSpace)}, Nothing)
            AddObject(New Layout With {.LayoutName = "Layout1", .TabOrder = 1, .BlockTableRecordId = bt(BlockTableRecord.PaperSpace)}, Nothing)
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Partial Public Class Editor
        ''' <summary>The viewport the drawing names as active (Cvport); none: the null id.</summary>
        Public ReadOnly Property ActiveViewportId As DatabaseServices.ObjectId
            Get
                Dim id = Doc.Database.Cvport
                Return If(id.IsNull OrElse id.IsErased, DatabaseServices.ObjectId.Null, id)
            End Get
        End Property
    End Class

End Namespace
