' Stand-in for AutoCAD's curve geometry (Autodesk.AutoCAD.DatabaseServices.Curve, Arc, Circle),
' computed for real: a curve is a chain of straight and circular segments in the XY plane (a
' segment's bulge is tan(sweep/4), positive counter-clockwise), each over a range of parameters.
' Parameters as AutoCAD's: the distance along a line, the angle on an arc or circle, the vertex
' index plus the fraction of the segment on a polyline.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    ''' <summary>One segment from A to B: straight (bulge 0) or an arc; parameters P0 to P1.</summary>
    Friend Structure Seg
        Public A As Point3d, B As Point3d, Bulge As Double, P0 As Double, P1 As Double
        Public Sub New(a As Point3d, b As Point3d, bulge As Double, p0 As Double, p1 As Double)
            Me.A = a : Me.B = b : Me.Bulge = bulge : Me.P0 = p0 : Me.P1 = p1
        End Sub
        ''' <summary>The signed sweep angle.</summary>
        Public ReadOnly Property Theta As Double
            Get
                Return 4 * Math.Atan(Bulge)
            End Get
        End Property
        Public ReadOnly Property IsArc As Boolean
            Get
                Return Bulge <> 0 AndAlso A.DistanceTo(B) > 0
            End Get
        End Property
        Public ReadOnly Property Radius As Double
            Get
                Return Math.Abs(A.DistanceTo(B) * (1 + Bulge * Bulge) / (4 * Bulge))
            End Get
        End Property
        Public ReadOnly Property Center As Point3d
            Get
                Dim c = A.DistanceTo(B), d = c * (1 - Bulge * Bulge) / (4 * Bulge)
                Dim u = (B - A) / c
                Return New Point3d((A.X + B.X) / 2 - u.Y * d, (A.Y + B.Y) / 2 + u.X * d, A.Z)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return If(IsArc, Radius * Math.Abs(Theta), A.DistanceTo(B))
            End Get
        End Property
        Public Function PointAt(t As Double) As Point3d
            If Not IsArc Then Return A + (B - A) * t
            Return A.TransformBy(Matrix3d.Rotation(Theta * t, Vector3d.ZAxis, Center))
        End Function
        ''' <summary>The derivative of the point by the parameter.</summary>
        Public Function Derivative(t As Double) As Vector3d
            Dim d = If(IsArc, Vector3d.ZAxis.CrossProduct(PointAt(t) - Center) * Theta, B - A)
            Return If(P1 = P0, d, d / (P1 - P0))
        End Function
        ''' <summary>The fraction 0..1 of the segment's point nearest p.</summary>
        Public Function Closest(p As Point3d) As Double
            If Not IsArc Then
                Dim l2 = (B - A).DotProduct(B - A)
                Return If(l2 = 0, 0, Math.Max(0, Math.Min(1, (p - A).DotProduct(B - A) / l2)))
            End If
            Dim c = Center, th = Theta
            Dim d = (Math.Atan2(p.Y - c.Y, p.X - c.X) - Math.Atan2(A.Y - c.Y, A.X - c.X)) * Math.Sign(th)
            d -= 2 * Math.PI * Math.Floor(d / (2 * Math.PI))
            If d <= Math.Abs(th) Then Return d / Math.Abs(th)
            Return If(p.DistanceTo(A) <= p.DistanceTo(B), 0, 1)
        End Function
        ''' <summary>Where the carrier lines or circles of both segments meet (2D).</summary>
        Public Function CarrierCrossings(o As Seg) As List(Of Point3d)
            Dim r As New List(Of Point3d)
            If Not IsArc AndAlso Not o.IsArc Then
                Dim d1 = B - A, d2 = o.B - o.A, den = d1.X * d2.Y - d1.Y * d2.X
                If Math.Abs(den) > 1.0E-12 Then
                    Dim t = ((o.A.X - A.X) * d2.Y - (o.A.Y - A.Y) * d2.X) / den
                    r.Add(A + d1 * t)
                End If
            ElseIf IsArc AndAlso o.IsArc Then
                Dim c1 = Center, c2 = o.Center, r1 = Radius, r2 = o.Radius
                Dim d = New Point2d(c1.X, c1.Y).GetDistanceTo(New Point2d(c2.X, c2.Y))
                If d = 0 OrElse d > r1 + r2 + 1.0E-9 OrElse d < Math.Abs(r1 - r2) - 1.0E-9 Then Return r
                Dim k = (r1 * r1 - r2 * r2 + d * d) / (2 * d), h = Math.Sqrt(Math.Max(0, r1 * r1 - k * k))
                Dim ux = (c2.X - c1.X) / d, uy = (c2.Y - c1.Y) / d
                r.Add(New Point3d(c1.X + k * ux - h * uy, c1.Y + k * uy + h * ux, A.Z))
                r.Add(New Point3d(c1.X + k * ux + h * uy, c1.Y + k * uy - h * ux, A.Z))
            Else
                Dim l = If(IsArc, o, Me), c = If(IsArc, Me, o)
                Dim cc = c.Center, rr = c.Radius, d = l.B - l.A
                Dim fx = l.A.X - cc.X, fy = l.A.Y - cc.Y
                Dim qa = d.X * d.X + d.Y * d.Y, qb = 2 * (fx * d.X + fy * d.Y), qc = fx * fx + fy * fy - rr * rr
                Dim disc = qb * qb - 4 * qa * qc
                If qa = 0 OrElse disc < -1.0E-9 Then Return r
                For Each s In {-1, 1}
                    r.Add(l.A + d * ((-qb + s * Math.Sqrt(Math.Max(0, disc))) / (2 * qa)))
                Next
            End If
            Return r
        End Function
    End Structure

    Partial Public MustInherit Class Curve
        Private Const Eps As Double = 0.000000001

        ''' <summary>The curve's segments in order; empty for a curve without geometry.</summary>
        Friend MustOverride Function Segs() As List(Of Seg)
        ''' <summary>A copy of the curve, with its properties, running from parameter a to b (b past
        ''' EndParam wraps round a closed curve).</summary>
        Friend MustOverride Function Piece(a As Double, b As Double) As Curve

        Public ReadOnly Property StartParam As Double
            Get
                Return Segs()(0).P0
            End Get
        End Property
        Public ReadOnly Property EndParam As Double
            Get
                Return Segs().Last().P1
            End Get
        End Property

        Private Function SegAt(param As Double) As Seg
            Dim s = Segs()
            Dim i = s.FindIndex(Function(x) param <= x.P1)
            Return s(If(i < 0, s.Count - 1, i))
        End Function
        Private Shared Function Fraction(s As Seg, param As Double) As Double
            Return If(s.P1 = s.P0, 0, (param - s.P0) / (s.P1 - s.P0))
        End Function

        Public Function GetPointAtParameter(param As Double) As Point3d
            Dim s = SegAt(param)
            Return s.PointAt(Fraction(s, param))
        End Function
        ''' <summary>
        ''' Returns the parameter of the nearest point even when p lies off the curve, whereas
        ''' AutoCAD throws eInvalidInput for a point not on the curve; GetDistAtPoint and the
        ''' Point3d overload of GetFirstDerivative inherit this.
        ''' </summary>
        Public Function GetParameterAtPoint(p As Point3d) As Double
            Dim best = Double.MaxValue, r = 0.0
            For Each s In Segs()
                Dim t = s.Closest(p), d = s.PointAt(t).DistanceTo(p)
                If d < best - Eps Then best = d : r = s.P0 + t * (s.P1 - s.P0)
            Next
            Return r
        End Function
        ''' <summary>
        ''' extend is ignored: the nearest point always lies on the curve as drawn, whereas AutoCAD
        ''' with True may give a point on the curve's extension.
        ''' </summary>
        Public Function GetClosestPointTo(p As Point3d, extend As Boolean) As Point3d
            Return GetPointAtParameter(GetParameterAtPoint(p))
        End Function
        Public Function GetDistanceAtParameter(param As Double) As Double
            Dim d = 0.0
            For Each s In Segs()
                If param >= s.P1 Then d += s.Length Else Return d + s.Length * Fraction(s, param)
            Next
            Return d
        End Function
        Public Function GetParameterAtDistance(dist As Double) As Double
            For Each s In Segs()
                If dist <= s.Length OrElse s.P1 = EndParam Then Return s.P0 + If(s.Length = 0, 0, dist / s.Length) * (s.P1 - s.P0)
                dist -= s.Length
            Next
            Return EndParam
        End Function
        Public Function GetDistAtPoint(p As Point3d) As Double
            Return GetDistanceAtParameter(GetParameterAtPoint(p))
        End Function
        Public Function GetPointAtDist(dist As Double) As Point3d
            Return GetPointAtParameter(GetParameterAtDistance(dist))
        End Function
        Public Function GetFirstDerivative(param As Double) As Vector3d
            Dim s = SegAt(param)
            Return s.Derivative(Fraction(s, param))
        End Function
        Public Function GetFirstDerivative(p As Point3d) As Vector3d
            Return GetFirstDerivative(GetParameterAtPoint(p))
        End Function

        ''' <summary>The enclosed area; an open curve is closed by the chord from its end to its start.</summary>
        Public Overridable ReadOnly Property Area As Double
            Get
                Dim a = 0.0, segList = Segs()
                For Each s In segList
                    a += (s.A.X * s.B.Y - s.B.X * s.A.Y) / 2
                    If s.IsArc Then a += Math.Sign(s.Theta) * s.Radius ^ 2 / 2 * (Math.Abs(s.Theta) - Math.Sin(Math.Abs(s.Theta)))
                Next
                Dim p = segList.Last().B, q = segList(0).A
                Return Math.Abs(a + (p.X * q.Y - q.X * p.Y) / 2)
            End Get
        End Property

        ''' <summary>The pieces between the given points (taken at their nearest parameters); a closed
        ''' curve gives one piece per point, the last running round past its start.</summary>
        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim ps = points.Select(Function(p) GetParameterAtPoint(p)).OrderBy(Function(x) x).ToList()
            If Closed Then
                If ps.Count > 0 Then ps.Add(ps(0) + EndParam - StartParam)
            Else
                ps = ps.Where(Function(x) x > StartParam + Eps AndAlso x < EndParam - Eps).ToList()
                ps.Insert(0, StartParam) : ps.Add(EndParam)
            End If
            Dim r As New DBObjectCollection
            For i = 0 To ps.Count - 2
                If ps(i + 1) - ps(i) > Eps Then r.Add(Piece(ps(i), ps(i + 1)))
            Next
            Return r
        End Function

        ''' <summary>Where this curve and the other meet, both as drawn.</summary>
        Friend Function Crossings(other As Curve) As List(Of Point3d)
            Dim r As New List(Of Point3d)
            For Each s In Segs()
                For Each o In other.Segs()
                    For Each p In s.CarrierCrossings(o)
                        If s.PointAt(s.Closest(p)).DistanceTo(p) < 0.0000001 AndAlso o.PointAt(o.Closest(p)).DistanceTo(p) < 0.0000001 AndAlso Not r.Any(Function(x) x.DistanceTo(p) < 0.0000001) Then r.Add(p)
                    Next
                Next
            Next
            Return r
        End Function
    End Class

    Partial Public MustInherit Class Entity
        ''' <summary>Adds the points where two curves meet to points. Only OnBothOperands is modelled:
        ''' the other modes are taken as it.</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            If TypeOf Me Is Curve AndAlso TypeOf entityPointer Is Curve Then
                For Each p In DirectCast(Me, Curve).Crossings(DirectCast(entityPointer, Curve))
                    points.Add(p)
                Next
            End If
        End Sub
    End Class

    Public Class Arc
        Inherits Curve
        <Dwg> Public Property Center As Point3d
        <Dwg> Public Property Radius As Double
        <Dwg> Public Property StartAngle As Double
        <Dwg> Public Property EndAngle As Double
        <Dwg> Public Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center : Me.Radius = radius : Me.StartAngle = startAngle : Me.EndAngle = endAngle
        End Sub
        ''' <summary>The counter-clockwise sweep from StartAngle to EndAngle.</summary>
        Private ReadOnly Property Sweep As Double
            Get
                Dim s = EndAngle - StartAngle
                Return s - 2 * Math.PI * Math.Floor(s / (2 * Math.PI))
            End Get
        End Property
        Private Function At(angle As Double) As Point3d
            Return Center + New Vector3d(Math.Cos(angle), Math.Sin(angle), 0) * Radius
        End Function
        ''' <summary>
        ''' Normal is not used here: the arc is always built parallel to the XY plane at Center's Z,
        ''' whereas AutoCAD measures StartAngle and EndAngle in the plane of Normal.
        ''' </summary>
        Friend Overrides Function Segs() As List(Of Seg)
            Return New List(Of Seg) From {New Seg(At(StartAngle), At(EndAngle), Math.Tan(Sweep / 4), StartAngle, StartAngle + Sweep)}
        End Function
        Friend Overrides Function Piece(a As Double, b As Double) As Curve
            Dim r = DirectCast(Clone(), Arc)
            r.StartAngle = a : r.EndAngle = b
            Return r
        End Function
        Public Overrides Property StartPoint As Point3d
            Get
                Return At(StartAngle)
            End Get
            Set(value As Point3d)
                Throw New Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Public Overrides Property EndPoint As Point3d
            Get
                Return At(EndAngle)
            End Get
            Set(value As Point3d)
                Throw New Exception(ErrorStatus.NotApplicable)
            End Set
        End Property
        Friend Overrides Function ExtentPoints() As IEnumerable(Of Point3d)
            Return Enumerable.Range(0, 65).Select(Function(i) At(StartAngle + Sweep * i / 64))
        End Function
        ''' <summary>
        ''' Only the turn and length of the transformed X axis are applied, so a non-uniform scale
        ''' still leaves a circular arc and a mirror keeps the sweep counter-clockwise, whereas
        ''' AutoCAD throws eCannotScaleNonUniformly for a non-uniform scale.
        ''' </summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            MyBase.TransformBy(m)
            Dim x = Vector3d.XAxis.TransformBy(m), turn = Math.Atan2(x.Y, x.X)
            Center = Center.TransformBy(m) : Radius *= x.Length : StartAngle += turn : EndAngle += turn
        End Sub
    End Class

End Namespace
