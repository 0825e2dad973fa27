' Stand-in for AutoCAD's entities and block records (Autodesk.AutoCAD.DatabaseServices), with the
' geometry the jobs need computed for real.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
        Public Sub AddPoint(p As Point3d)
            _MinPoint = New Point3d(Math.Min(MinPoint.X, p.X), Math.Min(MinPoint.Y, p.Y), Math.Min(MinPoint.Z, p.Z))
            _MaxPoint = New Point3d(Math.Max(MaxPoint.X, p.X), Math.Max(MaxPoint.Y, p.Y), Math.Max(MaxPoint.Z, p.Z))
        End Sub
        Public Sub AddExtents(e As Extents3d)
            AddPoint(e.MinPoint) : AddPoint(e.MaxPoint)
        End Sub
        Friend Shared Function Of3d(points As IEnumerable(Of Point3d)) As Extents3d
            ' An empty point list throws InvalidInput in this stub, so GeometricExtents fails this
            ' way for any entity that gives no extent points. AutoCAD reports an entity without
            ' extents with eNullExtents instead.
            If Not points.Any() Then Throw New Exception(ErrorStatus.InvalidInput, "no extents")
            Dim e As New Extents3d(points.First, points.First)
            For Each p In points : e.AddPoint(p) : Next
            Return e
        End Function
    End Structure

    Public MustInherit Class Entity
        Inherits DBObject
        Friend pLayer As ObjectId
        Friend pLinetype As ObjectId
        Friend pColor As Color

        Private Function Table(name As String) As SymbolTable
            Return If(Db, HostApplicationServices.WorkingDatabase).TableOf(name)
        End Function

        Public Property Layer As String
            Get
                Return If(pLayer.IsNull, "", DirectCast(pLayer.Obj, LayerTableRecord).Name)
            End Get
            Set(value As String)
                CheckWrite()
                pLayer = Table("LayerTableId").Item(value)
            End Set
        End Property
        <Dwg(Table:="LayerTableId")> Public Property LayerId As ObjectId
            Get
                Return pLayer
            End Get
            Set(value As ObjectId)
                CheckWrite()
                If Not TypeOf value.Obj Is LayerTableRecord Then Throw New Exception(ErrorStatus.InvalidInput, "not a layer")
                pLayer = value
            End Set
        End Property
        Public Property Linetype As String
            Get
                Return If(pLinetype.IsNull, "", DirectCast(pLinetype.Obj, LinetypeTableRecord).Name)
            End Get
            Set(value As String)
                CheckWrite()
                pLinetype = Table("LinetypeTableId").Item(value)
            End Set
        End Property
        <Dwg(Table:="LinetypeTableId")> Public Property LinetypeId As ObjectId
            Get
                Return pLinetype
            End Get
            Set(value As ObjectId)
                CheckWrite()
                pLinetype = value
            End Set
        End Property
        <Dwg> Public Property Color As Color
            Get
                Return If(pColor, Color.FromColorIndex(ColorMethod.ByLayer, 256))
            End Get
            Set(value As Color)
                CheckWrite()
                pColor = value
            End Set
        End Property
        Public Property ColorIndex As Integer
            Get
                Return Color.ColorIndex
            End Get
            Set(value As Integer)
                Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property
        <Dwg> Public Property LineWeight As LineWeight = LineWeight.ByLayer
        <Dwg> Public Property Visible As Boolean = True
        Public Property Transparency As Transparency

        Public ReadOnly Property BlockId As ObjectId
            Get
                Return OwnerId
            End Get
        End Property
        Public ReadOnly Property BlockName As String
            Get
                Return If(TypeOf OwnerObj Is BlockTableRecord, DirectCast(OwnerObj, BlockTableRecord).Name, "")
            End Get
        End Property

        ''' <summary>Takes the current layer, colour and linetype of the database.</summary>
        Public Sub SetDatabaseDefaults()
            SetDatabaseDefaults(If(Db, HostApplicationServices.WorkingDatabase))
        End Sub
        Public Sub SetDatabaseDefaults(d As Database)
            pLayer = d.Clayer : pColor = d.Cecolor : pLinetype = d.Celtype
        End Sub
        Friend Sub FillDefaults(d As Database)
            If pLayer.IsNull Then pLayer = d.Clayer
            If pLinetype.IsNull Then pLinetype = d.Celtype
            If pColor Is Nothing Then pColor = d.Cecolor
        End Sub

        Friend Overrides Sub CheckCanErase()
            Dim l = TryCast(pLayer.Obj, LayerTableRecord)
            If l IsNot Nothing AndAlso l.IsLocked Then Throw New Exception(ErrorStatus.OnLockedLayer)
        End Sub

        ''' <summary>The points that span the entity, for its extents.</summary>
        Friend Overridable Function ExtentPoints() As IEnumerable(Of Point3d)
            Return New Point3d() {}
        End Function
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of3d(ExtentPoints())
            End Get
        End Property
        ''' <summary>The extents; Nothing where the entity has none (GeometricExtents throws there).</summary>
        Public ReadOnly Property Bounds As Extents3d?
            Get
                If Not ExtentPoints().Any() Then Return Nothing
                Return GeometricExtents
            End Get
        End Property
        ''' <summary>Applies a transformation to the entity's geometry.</summary>
        Public Overridable Sub TransformBy(m As Matrix3d)
            ' In this stub the base only checks that the object is open for write. Any entity kind
            ' that does not override this keeps its geometry unchanged, while AutoCAD's
            ' TransformBy transforms every entity.
            CheckWrite()
        End Sub
        ''' <summary>Redraws the entity; the stand-in draws nothing.</summary>
        Public Sub Draw()
        End Sub
        Public Function GetTransformedCopy(m As Matrix3d) As Entity
            Dim c = DirectCast(Clone(), Entity)
            c.TransformBy(m)
            Return c
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Friend Entities As New List(Of ObjectId)
        Friend DrawOrder As ObjectId
        <Dwg> Public Property Origin As Point3d
        <Dwg> Public Property Comments As String = ""
        <Dwg> Public Property PathName As String = ""
        ''' <summary>Dynamic blocks: the dynamic block definition is marked Dynamic; an anonymous copy
        ''' (*U...) that holds the current state of references names it in DynamicBlock.</summary>
        <Dwg> Friend Property Dynamic As Boolean
        <Dwg(Table:="BlockTableId")> Friend Property DynamicBlockId As ObjectId
        ''' <summary>A dynamic definition's properties with the values a new reference starts with.</summary>
        <Dwg> Friend Property DynamicProperties As String = ""
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return Dynamic
            End Get
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        ''' <summary>The layout of a model or paper space block; null for other blocks.</summary>
        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return If(Db?.Objects.OfType(Of Layout).FirstOrDefault(Function(l) Not l.ErasedFlag AndAlso l.BlockTableRecordId.Obj Is Me)?.ObjectId, ObjectId.Null)
            End Get
        End Property
        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property
        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                ' Always False in this stub, while AutoCAD gives True for a block attached as an
                ' overlay external reference.
                Return False
            End Get
        End Property
        Public ReadOnly Property IsAProxy As Boolean
            Get
                ' Always False in this stub, while AutoCAD gives True for a record that is a proxy
                ' for an object whose application is not loaded.
                Return False
            End Get
        End Property
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Me.Any(Function(id) TypeOf id.Obj Is AttributeDefinition)
            End Get
        End Property

        Public Function AppendEntity(ent As Entity) As ObjectId
            CheckWrite()
            Dim d = Db
            d.AddObject(ent, Me)
            ent.FillDefaults(d)
            Entities.Add(ent.ObjectId)
            Dim br = TryCast(ent, BlockReference)
            If br IsNot Nothing Then
                For Each a In br.NewAttributes : br.AttributeCollection.AppendAttribute(a) : Next
                br.NewAttributes.Clear()
            End If
            Return ent.ObjectId
        End Function

        ''' <summary>The block references that use this block, in all spaces and blocks.</summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            ' directOnly and forceValidity are ignored here, and AutoCAD's result depends on them.
            ' The result is always the unerased references that have an owner and point straight
            ' at this record.
            Return New ObjectIdCollection(Db.Objects.OfType(Of BlockReference).Where(Function(r) Not r.ErasedFlag AndAlso r.BlockTableRecord.Obj Is Me AndAlso r.OwnerObj IsNot Nothing).Select(Function(r) r.ObjectId))
        End Function

        ''' <summary>The draw order table of this block, created on first use; it starts in the order of
        ''' the entities.</summary>
        Public ReadOnly Property DrawOrderTableId As ObjectId
            Get
                If DrawOrder.IsNull Then
                    DrawOrder = Db.AddObject(New DrawOrderTable, Me)
                End If
                Return DrawOrder
            End Get
        End Property

        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return Entities.Select(Function(i) i.Obj)
        End Function

        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(Entities.Where(Function(r) Not r.IsErased).ToList())
        End Function
        Private Function GetEnumerator2() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Walks the entities of a block record (what BlockTableRecord.GetEnumerator gives).</summary>
    Public Class BlockTableRecordEnumerator
        Implements IEnumerator(Of ObjectId)
        Private ReadOnly Items As IEnumerator(Of ObjectId)
        Friend Sub New(ids As List(Of ObjectId))
            Items = ids.GetEnumerator()
        End Sub
        Public ReadOnly Property Current As ObjectId Implements IEnumerator(Of ObjectId).Current
            Get
                Return Items.Current
            End Get
        End Property
        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Items.Current
            End Get
        End Property
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return Items.MoveNext()
        End Function
        Public Sub Reset() Implements IEnumerator.Reset
            Items.Reset()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>The draw order of a block's entities: a list of their ids, first drawn first.</summary>
    Public Class DrawOrderTable
        Inherits DBObject
        Friend Order As New List(Of ObjectId)

        Private Function Current() As List(Of ObjectId)
            Dim btr = DirectCast(OwnerObj, BlockTableRecord)
            Order.RemoveAll(Function(i) Not btr.Entities.Contains(i))
            For Each i In btr.Entities
                If Not Order.Contains(i) Then Order.Add(i)
            Next
            Return Order
        End Function
        ''' <summary>
        ''' honorSortentsMask is ignored in this stub, and the full stored order comes back whatever
        ''' its value. AutoCAD checks the mask against the SORTENTS setting.
        ''' </summary>
        Public Function GetFullDrawOrder(honorSortentsMask As Byte) As ObjectIdCollection
            Return New ObjectIdCollection(Current().Where(Function(i) Not i.IsErased))
        End Function
        Public Sub MoveToTop(ids As ObjectIdCollection)
            CheckWrite()
            Dim l = Current()
            For Each i In ids : l.Remove(i) : Next
            l.AddRange(ids)
        End Sub
        Public Sub MoveToBottom(ids As ObjectIdCollection)
            CheckWrite()
            Dim l = Current()
            For Each i In ids : l.Remove(i) : Next
            l.InsertRange(0, ids)
        End Sub
    End Class

    Public MustInherit Class Curve
        Inherits Entity
        Public Overridable Property Closed As Boolean
        Public Overridable Property StartPoint As Point3d
        Public Overridable Property EndPoint As Point3d
    End Class

    Public Class Line
        Inherits Curve
        Private pStart, pEnd As Point3d
        Public Sub New()
        End Sub
        Public Sub New(p1 As Point3d, p2 As Point3d)
            pStart = p1 : pEnd = p2
        End Sub
        <Dwg> Public Overrides Property StartPoint As Point3d
            Get
                Return pStart
            End Get
            Set(value As Point3d)
                CheckWrite() : pStart = value
            End Set
        End Property
        <Dwg> Public Overrides Property EndPoint As Point3d
            Get
                Return pEnd
            End Get
            Set(value As Point3d)
                CheckWrite() : pEnd = value
            End Set
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return pStart.DistanceTo(pEnd)
            End Get
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return {pStart, pEnd}
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {New Seg(pStart, pEnd, 0, 0, Length)}
        End Function
        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Dim r = DirectCast(Clone(), Line)
            r.pStart = GetPointAtParameter(a) : r.pEnd = GetPointAtParameter(b)
            Return r
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            pStart = pStart.TransformBy(m) : pEnd = pEnd.TransformBy(m)
        End Sub
    End Class

    Public Class Circle
        Inherits Curve
        <Dwg> Public Property Center As Point3d
        <Dwg> Public Property Radius As Double
        <Dwg> Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center : Me.Normal = normal : Me.Radius = radius
        End Sub
        Public Overrides Property Closed As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
            End Set
        End Property
        ''' <summary>Two half circles: parameter 0 to π and π to 2π, from the point at angle 0.</summary>
        Friend Overrides Function Segs() As List(Of Seg)
            Dim a = Center + Vector3d.XAxis * Radius, b = Center - Vector3d.XAxis * Radius
            Return New List(Of Seg) From {New Seg(a, b, 1, 0, Math.PI), New Seg(b, a, 1, Math.PI, 2 * Math.PI)}
        End Function
        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Dim r As New Arc(Center, Radius, a, b)
            r.pLayer = pLayer : r.pColor = pColor : r.pLinetype = pLinetype : r.LineWeight = LineWeight
            Return r
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return Segs()(0).A
            End Get
            Set(value As Point3d)
                Throw New Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return StartPoint
            End Get
            Set(value As Point3d)
                Throw New Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            ' The box lies in the XY plane around Center whatever Normal is, so a tilted circle
            ' gets flat extents here. AutoCAD gives the extents of the circle in its own plane.
            Return {New Point3d(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3d(Center.X + Radius, Center.Y + Radius, Center.Z)}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            ' Normal stays as it was, and Radius is scaled by the length the X axis gets. A matrix
            ' scaling X by 2 and Y by 1 doubles the radius, and a turn out of the XY plane leaves
            ' the circle flat. AutoCAD turns the normal with the matrix.
            Center = Center.TransformBy(m) : Radius *= Vector3d.XAxis.TransformBy(m).Length
        End Sub
    End Class

    ''' <summary>A lightweight polyline: 2D vertices with bulges and widths at an elevation.</summary>
    Public Class Polyline
        Inherits Curve
        Friend Structure Vertex
            Public P As Point2d, Bulge As Double, StartWidth As Double, EndWidth As Double
        End Structure
        Friend Vertices As New List(Of Vertex)
        Private pClosed As Boolean
        Public Sub New()
        End Sub
        Public Sub New(vertices As Integer)
        End Sub
        <Dwg> Public Property Elevation As Double
        <Dwg> Public Overrides Property Closed As Boolean
            Get
                Return pClosed
            End Get
            Set(value As Boolean)
                CheckWrite() : pClosed = value
            End Set
        End Property
        ''' <summary>The vertices in the drawing file: "x,y,bulge,startwidth,endwidth" separated by ";".</summary>
        <Dwg> Friend Property VertexList As String
            Get
                Return String.Join(";", Vertices.Select(Function(v) String.Join(",", {v.P.X, v.P.Y, v.Bulge, v.StartWidth, v.EndWidth}.Select(Function(d) d.ToString("R", Globalization.CultureInfo.InvariantCulture)))))
            End Get
            Set(value As String)
                Vertices.Clear()
                For Each s In value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim d = s.Split(","c).Select(Function(x) Double.Parse(x, Globalization.CultureInfo.InvariantCulture)).ToArray()
                    Vertices.Add(New Vertex With {.P = New Point2d(d(0), d(1)), .Bulge = If(d.Length > 2, d(2), 0), .StartWidth = If(d.Length > 3, d(3), 0), .EndWidth = If(d.Length > 4, d(4), 0)})
                Next
            End Set
        End Property
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property
        Public Sub AddVertexAt(index As Integer, p As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            CheckWrite()
            Vertices.Insert(index, New Vertex With {.P = p, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub
        Public Sub RemoveVertexAt(index As Integer)
            CheckWrite()
            Vertices.RemoveAt(index)
        End Sub
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Vertices(index).P
        End Function
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Vertices(index).P.X, Vertices(index).P.Y, Elevation)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return Vertices(index).Bulge
        End Function
        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            CheckWrite()
            Dim v = Vertices(index)
            v.Bulge = bulge
            Vertices(index) = v
        End Sub
        Public Function GetStartWidthAt(index As Integer) As Double
            Return Vertices(index).StartWidth
        End Function
        Public Function GetEndWidthAt(index As Integer) As Double
            Return Vertices(index).EndWidth
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Dim n = Vertices.Count
            Return Enumerable.Range(0, If(pClosed, n, n - 1)).Select(Function(i) New Seg(GetPoint3dAt(i), GetPoint3dAt((i + 1) Mod n), Vertices(i).Bulge, i, i + 1)).ToList()
        End Function
        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Dim r = DirectCast(Clone(), Polyline), s = Segs(), p = a
            r.Vertices.Clear() : r.pClosed = False
            While p < b - 0.000000001
                Dim i = CInt(Math.Floor(p + 0.000000001)), sg = s(i Mod s.Count), nxt = Math.Min(i + 1, b)
                r.Vertices.Add(New Vertex With {.P = New Point2d(sg.PointAt(p - i).X, sg.PointAt(p - i).Y), .Bulge = Math.Tan(sg.Theta * (nxt - p) / 4), .StartWidth = Vertices(i Mod s.Count).StartWidth, .EndWidth = Vertices(i Mod s.Count).EndWidth})
                p = nxt
            End While
            Dim e = GetPointAtParameter(If(b > EndParam + 0.000000001, b - EndParam, b))
            r.Vertices.Add(New Vertex With {.P = New Point2d(e.X, e.Y)})
            Return r
        End Function
        ''' <summary>
        ''' Only the vertices count here, so arc segments that bulge past their end points and
        ''' segment widths are left out. AutoCAD's extents take in both.
        ''' </summary>
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Enumerable.Range(0, Vertices.Count).Select(Function(i) GetPoint3dAt(i))
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
            Set(value As Point3d)
                SetPointAt(0, New Point2d(value.X, value.Y))
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return GetPoint3dAt(Vertices.Count - 1)
            End Get
            Set(value As Point3d)
                SetPointAt(Vertices.Count - 1, New Point2d(value.X, value.Y))
            End Set
        End Property
        Public Sub SetPointAt(index As Integer, p As Point2d)
            CheckWrite()
            Dim v = Vertices(index)
            v.P = p
            Vertices(index) = v
        End Sub
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            For i = 0 To Vertices.Count - 1
                Dim v = Vertices(i)
                ' Bulges and widths are kept as they were, and the elevation comes from the first
                ' vertex's new Z. AutoCAD's TransformBy also scales the widths with the matrix.
                Dim p = GetPoint3dAt(i).TransformBy(m)
                v.P = New Point2d(p.X, p.Y)
                Vertices(i) = v
                If i = 0 Then Elevation = p.Z
            Next
        End Sub
    End Class

    ''' <summary>A 2D or 3D polyline; its vertices are kept as points (the vertex objects are not modelled).</summary>
    Public MustInherit Class PolylineWithPoints
        Inherits Curve
        Friend Points As New List(Of Point3d)
        Private pClosed As Boolean
        <Dwg> Public Overrides Property Closed As Boolean
            Get
                Return pClosed
            End Get
            Set(value As Boolean)
                CheckWrite() : pClosed = value
            End Set
        End Property
        ''' <summary>The vertices in the drawing file: "x,y,z" separated by ";".</summary>
        <Dwg> Friend Property PointList As String
            Get
                Return String.Join(";", Points.Select(Function(p) DwgFile.Format(p)))
            End Get
            Set(value As String)
                Points = value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) DwgFile.ParsePoint(s)).ToList()
            End Set
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Points
        End Function
        Friend Overrides Function Segs() As List(Of Seg)
            Dim n = Points.Count
            Return Enumerable.Range(0, If(pClosed, n, n - 1)).Select(Function(i) New Seg(Points(i), Points((i + 1) Mod n), 0, i, i + 1)).ToList()
        End Function
        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Throw New Exception(ErrorStatus.NotApplicable)
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            Points = Points.Select(Function(p) p.TransformBy(m)).ToList()
        End Sub
    End Class
    Public Class Polyline2d
        Inherits PolylineWithPoints
    End Class
    Public Class Polyline3d
        Inherits PolylineWithPoints
    End Class

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
        BaseLeft = 10
        BaseCenter = 11
        BaseRight = 12
        BaseAlign = 13
        BottomAlign = 14
        MiddleAlign = 15
        TopAlign = 16
        BaseFit = 17
        BottomFit = 18
        MiddleFit = 19
        TopFit = 20
        BaseMid = 21
        BottomMid = 22
        MiddleMid = 23
        TopMid = 24
    End Enum

    Public Class DBText
        Inherits Entity
        Private pTextStyle As ObjectId
        <Dwg> Public Property TextString As String = ""
        <Dwg> Public Property Thickness As Double
        <Dwg> Public Property Oblique As Double
        <Dwg> Public Property IsMirroredInX As Boolean
        <Dwg> Public Property IsMirroredInY As Boolean
        <Dwg> Public Property Position As Point3d
        <Dwg> Public Property AlignmentPoint As Point3d
        <Dwg> Public Property Height As Double = 2.5
        <Dwg> Public Property Rotation As Double
        <Dwg> Public Property WidthFactor As Double = 1
        <Dwg> Public Property Justify As AttachmentPoint = AttachmentPoint.BaseLeft
        <Dwg> Public Property Normal As Vector3d = Vector3d.ZAxis
        <Dwg(Table:="TextStyleTableId")> Public Property TextStyleId As ObjectId
            Get
                Return pTextStyle
            End Get
            Set(value As ObjectId)
                CheckWrite() : pTextStyle = value
            End Set
        End Property
        Public ReadOnly Property TextStyleName As String
            Get
                Return If(pTextStyle.IsNull, "", DirectCast(pTextStyle.Obj, TextStyleTableRecord).Name)
            End Get
        End Property
        Public ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return Justify = AttachmentPoint.BaseLeft
            End Get
        End Property
        ''' <summary>Justify by vertical (rows: base, bottom, middle, top) and horizontal mode.</summary>
        Private Shared ReadOnly Modes As AttachmentPoint(,) = {
            {AttachmentPoint.BaseLeft, AttachmentPoint.BaseCenter, AttachmentPoint.BaseRight, AttachmentPoint.BaseAlign, AttachmentPoint.BaseMid, AttachmentPoint.BaseFit},
            {AttachmentPoint.BottomLeft, AttachmentPoint.BottomCenter, AttachmentPoint.BottomRight, AttachmentPoint.BottomAlign, AttachmentPoint.BottomMid, AttachmentPoint.BottomFit},
            {AttachmentPoint.MiddleLeft, AttachmentPoint.MiddleCenter, AttachmentPoint.MiddleRight, AttachmentPoint.MiddleAlign, AttachmentPoint.MiddleMid, AttachmentPoint.MiddleFit},
            {AttachmentPoint.TopLeft, AttachmentPoint.TopCenter, AttachmentPoint.TopRight, AttachmentPoint.TopAlign, AttachmentPoint.TopMid, AttachmentPoint.TopFit}}
        Private Function ModeOf(vertical As Boolean) As Integer
            For v = 0 To 3
                For h = 0 To 5
                    If Modes(v, h) = Justify Then Return If(vertical, v, h)
                Next
            Next
            Return 0
        End Function
        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return ModeOf(False)
            End Get
            Set(value As TextHorizontalMode)
                Justify = Modes(VerticalMode, value)
            End Set
        End Property
        Public Property VerticalMode As TextVerticalMode
            Get
                Return ModeOf(True)
            End Get
            Set(value As TextVerticalMode)
                Justify = Modes(value, HorizontalMode)
            End Set
        End Property
        ''' <summary>A field in the text: its code (e.g. "%<\AcObjProp Object(%<\_ObjId 1A>%).Parameter(3).UpdatedDistance>%");
        ''' TextString holds the field's last value, as the drawing keeps it.</summary>
        <Dwg> Friend Property FieldCode As String = ""
        Public Function getTextWithFieldCodes() As String
            Return If(FieldCode = "", TextString, FieldCode)
        End Function
        ''' <summary>The field becomes plain text: its last value stays.</summary>
        Public Sub ConvertFieldToText()
            CheckWrite()
            FieldCode = ""
        End Sub
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            ' Width is estimated as 0.8 × Height × WidthFactor for each character, counting at
            ' least one. For example, text "AB" at height 2.5 spans 4.0. Justify, Oblique and the
            ' style's glyphs play no part here, while AutoCAD measures the real text.
            Dim w = Height * WidthFactor * 0.8 * Math.Max(1, TextString.Length)
            Dim m = Matrix3d.Rotation(Rotation, Normal, Position)
            Return {Position, New Point3d(Position.X + w, Position.Y, Position.Z).TransformBy(m), New Point3d(Position.X + w, Position.Y + Height, Position.Z).TransformBy(m), New Point3d(Position.X, Position.Y + Height, Position.Z).TransformBy(m)}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            Dim dir = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(m)
            Height *= New Vector3d(0, 1, 0).TransformBy(m).Length
            Position = Position.TransformBy(m) : AlignmentPoint = AlignmentPoint.TransformBy(m)
            Rotation = Math.Atan2(dir.Y, dir.X)
        End Sub
    End Class

    Public Class MText
        Inherits Entity
        Private pTextStyle As ObjectId
        <Dwg> Public Property Contents As String = ""
        <Dwg> Public Property Location As Point3d
        <Dwg> Public Property TextHeight As Double = 2.5
        <Dwg> Public Property Width As Double
        <Dwg> Public Property Rotation As Double
        <Dwg> Public Property Attachment As AttachmentPoint = AttachmentPoint.TopLeft
        <Dwg(Table:="TextStyleTableId")> Public Property TextStyleId As ObjectId
            Get
                Return pTextStyle
            End Get
            Set(value As ObjectId)
                CheckWrite() : pTextStyle = value
            End Set
        End Property
        Public ReadOnly Property Text As String
            Get
                ' Contents comes back unchanged, format codes included, while AutoCAD's Text gives
                ' the contents with formatting stripped.
                Return Contents
            End Get
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            ' A rough box: it runs right from Location by the larger of Width and TextHeight and
            ' down by one TextHeight. It ignores Attachment, Rotation and the number of lines,
            ' unlike AutoCAD, which measures the wrapped text.
            Return {Location, New Point3d(Location.X + Math.Max(Width, TextHeight), Location.Y - TextHeight, Location.Z)}
        End Function
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            ' Only Location moves; Rotation, TextHeight and Width stay as they were. AutoCAD's
            ' TransformBy also turns and scales the text.
            Location = Location.TransformBy(m)
        End Sub
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum
    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Class AttributeDefinition
        Inherits DBText
        <Dwg> Public Property Tag As String = ""
        <Dwg> Public Property Prompt As String = ""
        <Dwg> Public Property Invisible As Boolean
        <Dwg> Public Property Constant As Boolean
        <Dwg> Public Property Preset As Boolean
        <Dwg> Public Property Verifiable As Boolean
        <Dwg> Public Property LockPositionInBlock As Boolean
    End Class

    Public Class AttributeReference
        Inherits DBText
        ''' <summary>The stand-in's attributes are single-line texts: no multiline attribute.</summary>
        Public ReadOnly Property IsMTextAttribute As Boolean = False
        Public ReadOnly Property MTextAttribute As MText = Nothing
        <Dwg> Public Property Tag As String = ""
        <Dwg> Public Property Invisible As Boolean
        <Dwg> Public Property LockPositionInBlock As Boolean
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            Me.Position = position : TextString = text : Me.Tag = tag : TextStyleId = style
        End Sub
        ''' <summary>Takes tag, text and properties from the definition, placed by the block's transform.</summary>
        Public Sub SetAttributeFromBlock(def As AttributeDefinition, blockTransform As Matrix3d)
            For Each p In GetType(DBText).GetProperties().Where(Function(x) x.CanWrite AndAlso x.DeclaringType Is GetType(DBText))
                p.SetValue(Me, p.GetValue(def))
            Next
            Tag = def.Tag : Invisible = def.Invisible : LockPositionInBlock = def.LockPositionInBlock
            LayerId = def.LayerId : pColor = def.pColor : pLinetype = def.pLinetype
            TransformBy(blockTransform)
        End Sub
        Friend Overrides Sub CheckCanErase()
        End Sub
    End Class

    ''' <summary>The attributes of a block reference.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly Owner As BlockReference
        Friend Sub New(owner As BlockReference)
            Me.Owner = owner
        End Sub
        Private ReadOnly Property Live As List(Of ObjectId)
            Get
                Return Owner.Attributes.Where(Function(i) Not i.IsErased).ToList()
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Live.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Live(index)
            End Get
        End Property
        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            Owner.CheckWrite()
            Dim id = Owner.Db.AddObject(att, Owner)
            att.FillDefaults(Owner.Db)
            Owner.Attributes.Add(id)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DynamicBlockReferenceProperty
        Private ReadOnly Owner As BlockReference
        Public ReadOnly Property PropertyName As String
        Friend Sub New(owner As BlockReference, name As String)
            Me.Owner = owner : PropertyName = name
        End Sub
        Public Property Value As Object
            Get
                Return Owner.DynProps.First(Function(p) p.Key = PropertyName).Value
            End Get
            Set(v As Object)
                Owner.CheckWrite()
                ' Only the stored value changes here. Nothing checks the property's allowed values
                ' or read-only state, and the block's geometry is not updated. In AutoCAD, setting
                ' Value reshapes the reference and rejects values the property does not allow.
                Owner.DynProps(Owner.DynProps.FindIndex(Function(p) p.Key = PropertyName)) = New KeyValuePair(Of String, Object)(PropertyName, v)
            End Set
        End Property
    End Class
    Public Class DynamicBlockReferencePropertyCollection
        Inherits System.Collections.ObjectModel.Collection(Of DynamicBlockReferenceProperty)
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Attributes As New List(Of ObjectId)
        ''' <summary>The attributes of a copy made by Explode, until the copy is appended.</summary>
        Friend NewAttributes As New List(Of AttributeReference)
        Private pBlock As ObjectId
        <Dwg> Public Property Position As Point3d
        <Dwg> Public Property Rotation As Double
        <Dwg> Public Property ScaleFactors As New Scale3d(1)
        <Dwg> Public Property Normal As Vector3d = Vector3d.ZAxis

        Public Sub New()
        End Sub
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position : pBlock = blockTableRecord
            If IsDynamicBlock Then DynamicProperties = DirectCast(DynamicBlockTableRecord.Obj, BlockTableRecord).DynamicProperties
        End Sub

        <Dwg(Table:="BlockTableId")> Public Property BlockTableRecord As ObjectId
            Get
                Return pBlock
            End Get
            Set(value As ObjectId)
                CheckWrite() : pBlock = value
            End Set
        End Property
        Public ReadOnly Property Name As String
            Get
                Return If(pBlock.IsNull, "", DirectCast(pBlock.Obj, BlockTableRecord).Name)
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        ''' <summary>The values of the dynamic properties, in the drawing file "Name=Value;...".</summary>
        Friend DynProps As New List(Of KeyValuePair(Of String, Object))
        <Dwg> Friend Property DynamicProperties As String
            Get
                If Not IsDynamicBlock Then Return ""
                Return String.Join(";", DynProps.Select(Function(p) p.Key & "=" & Convert.ToString(p.Value, Globalization.CultureInfo.InvariantCulture)))
            End Get
            Set(value As String)
                DynProps.Clear()
                For Each s In value.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim v = s.Substring(s.IndexOf("="c) + 1), d As Double
                    DynProps.Add(New KeyValuePair(Of String, Object)(s.Split("="c)(0), If(Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d), CObj(d), v)))
                Next
            End Set
        End Property
        ''' <summary>The dynamic block definition: the one the anonymous definition names, else the own.</summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Dim btr = TryCast(pBlock.Obj, BlockTableRecord)
                Return If(btr Is Nothing OrElse btr.DynamicBlockId.IsNull, pBlock, btr.DynamicBlockId)
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Dim d = TryCast(DynamicBlockTableRecord.Obj, BlockTableRecord)
                Return d IsNot Nothing AndAlso d.Dynamic
            End Get
        End Property
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Dim c As New DynamicBlockReferencePropertyCollection
                If IsDynamicBlock Then
                    For Each p In DynProps : c.Add(New DynamicBlockReferenceProperty(Me, p.Key)) : Next
                End If
                Return c
            End Get
        End Property
        ''' <summary>Copies the reference's current definition into a new named block and points the
        ''' reference at it; it is then no longer dynamic.</summary>
        Public Sub ConvertToStaticBlock(newBlockName As String)
            CheckWrite()
            If Not IsDynamicBlock Then Throw New Exception(ErrorStatus.NotApplicable, "not a dynamic block reference")
            Dim table = Db.TableOf("BlockTableId")
            If newBlockName = "" OrElse newBlockName.IndexOfAny("<>/"":;?*|,=`".ToCharArray()) >= 0 Then Throw New Exception(ErrorStatus.InvalidInput, newBlockName)
            If table.Has(newBlockName) Then Throw New Exception(ErrorStatus.DuplicateRecordName, newBlockName)
            Dim src = DirectCast(pBlock.Obj, BlockTableRecord)
            Dim n = DirectCast(src.Clone(), BlockTableRecord)
            n.Dynamic = False : n.DynamicBlockId = ObjectId.Null
            n.Name = newBlockName
            Db.AddObject(n, table)
            Db.WblockCloneObjects(New ObjectIdCollection(src), n.ObjectId, New IdMapping, DuplicateRecordCloning.Ignore, False)
            pBlock = n.ObjectId
            DynProps.Clear()
        End Sub

        ''' <summary>Block definition coordinates to world: scale, rotate, orient by the normal, move.
        ''' Setting it sets Position, Normal, Rotation and ScaleFactors; the attributes stay.</summary>
        Public Property BlockTransform As Matrix3d
            Get
                Dim origin = If(pBlock.IsNull, Point3d.Origin, DirectCast(pBlock.Obj, BlockTableRecord).Origin)
                Dim s As New Matrix3d({ScaleFactors.X, 0, 0, 0, 0, ScaleFactors.Y, 0, 0, 0, 0, ScaleFactors.Z, 0, 0, 0, 0, 1})
                Dim ocs = Matrix3d.PlaneToWorld(Normal)
                Dim posOcs = Position.TransformBy(ocs.Inverse)
                Return ocs * Matrix3d.Displacement(posOcs.GetAsVector) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) * s * Matrix3d.Displacement(origin.GetAsVector.Negate)
            End Get
            Set(newT As Matrix3d)
                CheckWrite()
                Dim xA = Vector3d.XAxis.TransformBy(newT), yA = Vector3d.YAxis.TransformBy(newT), zA = Vector3d.ZAxis.TransformBy(newT)
                Dim n = zA.GetNormal
                Dim ocsInv = Matrix3d.PlaneToWorld(n).Inverse
                Dim xo = xA.TransformBy(ocsInv), yo = yA.TransformBy(ocsInv)
                Dim r = Math.Atan2(xo.Y, xo.X)
                Rotation = If(r < 0, r + 2 * Math.PI, r)
                ScaleFactors = New Scale3d(xA.Length, If(xo.X * yo.Y - xo.Y * yo.X < 0, -1, 1) * yA.Length, zA.Length)
                Normal = n
                Position = If(pBlock.IsNull, Point3d.Origin, DirectCast(pBlock.Obj, BlockTableRecord).Origin).TransformBy(newT)
            End Set
        End Property

        ''' <summary>Adds copies of the block's entities (attribute definitions too, not the
        ''' reference's attributes) in world coordinates, in no database.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            For Each entId As ObjectId In DirectCast(pBlock.Obj, BlockTableRecord)
                Dim piece = DirectCast(entId.Obj.Clone(), Entity)
                Dim nested = TryCast(piece, BlockReference)
                If nested IsNot Nothing Then
                    ' A nested reference's copy gets copies of its attributes, which go into the database with it.
                    nested.Attributes = New List(Of ObjectId)
                    nested.NewAttributes = DirectCast(entId.Obj, BlockReference).Attributes.Where(Function(a) Not a.IsErased).Select(Function(a) DirectCast(a.Obj.Clone(), AttributeReference)).ToList()
                End If
                piece.TransformBy(BlockTransform)
                entitySet.Add(piece)
            Next
        End Sub

        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            BlockTransform = m * BlockTransform
            For Each a In Attributes
                a.Obj.WriteEnabled = True
                DirectCast(a.Obj, Entity).TransformBy(m)
            Next
            For Each a In NewAttributes : a.TransformBy(m) : Next
        End Sub

        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            If pBlock.IsNull Then Return {Position}
            Dim t = BlockTransform
            Dim pts = DirectCast(pBlock.Obj, BlockTableRecord).Where(Function(i) Not TypeOf i.Obj Is AttributeDefinition).SelectMany(Function(i) DirectCast(i.Obj, Entity).ExtentPoints()).Select(Function(p) p.TransformBy(t)).ToList()
            pts.AddRange(Attributes.Where(Function(a) Not a.IsErased).SelectMany(Function(a) DirectCast(a.Obj, Entity).ExtentPoints()))
            Return If(pts.Count = 0, {Position}, pts)
        End Function

        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return Attributes.Select(Function(i) i.Obj)
        End Function
    End Class

End Namespace
