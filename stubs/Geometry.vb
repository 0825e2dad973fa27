' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry: points, vectors and 4x4 matrices, computed for real.
Namespace Autodesk.AutoCAD.Geometry

    Public Class Tolerance
        Public Shared ReadOnly Property [Global] As New Tolerance
        Public Property EqualPoint As Double = 0.0000000001
        Public Property EqualVector As Double = 0.000000000001
    End Class

    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Shared ReadOnly Property Origin As Point2d = New Point2d(0, 0)
        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2)
        End Function
        Public Function IsEqualTo(p As Point2d) As Boolean
            Return GetDistanceTo(p) <= Tolerance.Global.EqualPoint
        End Function
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & ")"
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l = Length
            Return If(l = 0, Me, New Vector3d(X / l, Y / l, Z / l))
        End Function
        Public Function Negate() As Vector3d
            Return New Vector3d(-X, -Y, -Z)
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Public Function IsEqualTo(v As Vector3d) As Boolean
            ' The tolerance here is a thousand times the global EqualVector value, so vectors up
            ' to 1e-9 apart count as equal. AutoCAD's Vector3d.IsEqualTo compares the length of
            ' the difference against EqualVector itself.
            Return (Me - v).Length <= Tolerance.Global.EqualVector * 1000
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(X, Y, Z, 0)
        End Function
        Public Function RotateBy(angle As Double, axis As Vector3d) As Vector3d
            Return TransformBy(Matrix3d.Rotation(angle, axis, Point3d.Origin))
        End Function
        ''' <summary>The angle from the plane's X axis to the vector's projection, 0 to 2π.</summary>
        Public Function AngleOnPlane(plane As Plane) As Double
            Dim v = TransformBy(plane.ToWorld.Inverse)
            Dim a = Math.Atan2(v.Y, v.X)
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a.X * s, a.Y * s, a.Z * s)
        End Operator
        Public Shared Operator *(s As Double, a As Vector3d) As Vector3d
            Return a * s
        End Operator
        Public Shared Operator /(a As Vector3d, s As Double) As Vector3d
            Return New Vector3d(a.X / s, a.Y / s, a.Z / s)
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(xyz As Double())
            Me.New(xyz(0), xyz(1), If(xyz.Length > 2, xyz(2), 0))
        End Sub
        Public Shared ReadOnly Property Origin As New Point3d(0, 0, 0)
        Public Function DistanceTo(p As Point3d) As Double
            Return (p - Me).Length
        End Function
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return p - Me
        End Function
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function
        Public Function IsEqualTo(p As Point3d) As Boolean
            Return DistanceTo(p) <= Tolerance.Global.EqualPoint
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Dim r = m.Apply(X, Y, Z, 1)
            Return New Point3d(r.X, r.Y, r.Z)
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return Me + v
        End Function
        Public Function Subtract(v As Vector3d) As Point3d
            Return Me - v
        End Function
        Public Function ToArray() As Double()
            Return {X, Y, Z}
        End Function
        ''' <summary>The point in the plane's own 2D coordinates.</summary>
        Public Function Convert2d(plane As Plane) As Point2d
            Dim p = TransformBy(plane.ToWorld.Inverse)
            Return New Point2d(p.X, p.Y)
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
        Public Sub New()
        End Sub
        Public Sub New(points As Point3d())
            For Each p In points : Add(p) : Next
        End Sub
    End Class

    ''' <summary>A plane through a point with a normal; New() is the world XY plane.</summary>
    Public Class Plane
        Public ReadOnly Property PointOnPlane As Point3d
        Public ReadOnly Property Normal As Vector3d = Vector3d.ZAxis
        Public Sub New()
        End Sub
        Public Sub New(origin As Point3d, normal As Vector3d)
            PointOnPlane = origin : Me.Normal = normal
        End Sub
        Friend ReadOnly Property ToWorld As Matrix3d
            Get
                Return Matrix3d.Displacement(PointOnPlane.GetAsVector) * Matrix3d.PlaneToWorld(Normal)
            End Get
        End Property
    End Class

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(s As Double)
            Me.New(s, s, s)
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & X & "," & Y & "," & Z & ")"
        End Function
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d, Xaxis As Vector3d, Yaxis As Vector3d, Zaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis : Me.Zaxis = zAxis
        End Sub
    End Structure

    ''' <summary>A 4x4 row-major transformation matrix acting on column vectors.</summary>
    Public Structure Matrix3d
        Private m As Double(,)

        Private ReadOnly Property E As Double(,)
            Get
                If m Is Nothing Then m = New Double(3, 3) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}
                Return m
            End Get
        End Property

        Public Sub New(values As Double())
            m = New Double(3, 3) {}
            For i = 0 To 15 : m(i \ 4, i Mod 4) = values(i) : Next
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                Return E(row, col)
            End Get
        End Property

        Public Function ToArray() As Double()
            Dim a(15) As Double
            For i = 0 To 15 : a(i) = E(i \ 4, i Mod 4) : Next
            Return a
        End Function

        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Vector3d
            Dim a = E
            Return New Vector3d(a(0, 0) * x + a(0, 1) * y + a(0, 2) * z + a(0, 3) * w,
                                a(1, 0) * x + a(1, 1) * y + a(1, 2) * z + a(1, 3) * w,
                                a(2, 0) * x + a(2, 1) * y + a(2, 2) * z + a(2, 3) * w)
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d({1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1})
        End Function

        Public Shared Function Scaling(s As Double, center As Point3d) As Matrix3d
            Return Displacement(center.GetAsVector) * New Matrix3d({s, 0, 0, 0, 0, s, 0, 0, 0, 0, s, 0, 0, 0, 0, 1}) * Displacement(center.GetAsVector.Negate)
        End Function

        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u = axis.GetNormal, c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim r As New Matrix3d({t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                                   t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                                   t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0,
                                   0, 0, 0, 1})
            Return Displacement(center.GetAsVector) * r * Displacement(center.GetAsVector.Negate)
        End Function

        ''' <summary>Object coordinate system of a normal (AutoCAD's arbitrary axis algorithm) to world.</summary>
        Public Shared Function PlaneToWorld(normal As Vector3d) As Matrix3d
            Dim n = normal.GetNormal
            Dim ax As Vector3d = If(Math.Abs(n.X) < 1 / 64 AndAlso Math.Abs(n.Y) < 1 / 64,
                                    Vector3d.YAxis.CrossProduct(n), Vector3d.ZAxis.CrossProduct(n)).GetNormal
            Dim ay = n.CrossProduct(ax).GetNormal
            Return New Matrix3d({ax.X, ay.X, n.X, 0, ax.Y, ay.Y, n.Y, 0, ax.Z, ay.Z, n.Z, 0, 0, 0, 0, 1})
        End Function

        Public Shared Function WorldToPlane(normal As Vector3d) As Matrix3d
            Return PlaneToWorld(normal).Inverse
        End Function

        Public Function PreMultiplyBy(left As Matrix3d) As Matrix3d
            Return left * Me
        End Function

        Public Function PostMultiplyBy(right As Matrix3d) As Matrix3d
            Return Me * right
        End Function

        ''' <summary>The origin and axes that the matrix maps the world's onto.</summary>
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(Point3d.Origin.TransformBy(Me), Vector3d.XAxis.TransformBy(Me), Vector3d.YAxis.TransformBy(Me), Vector3d.ZAxis.TransformBy(Me))
            End Get
        End Property

        Public ReadOnly Property Translation As Vector3d
            Get
                Return New Vector3d(E(0, 3), E(1, 3), E(2, 3))
            End Get
        End Property

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(15) As Double
            For i = 0 To 3
                For j = 0 To 3
                    For k = 0 To 3 : r(i * 4 + j) += a.E(i, k) * b.E(k, j) : Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        ''' <summary>Gauss-Jordan inverse.</summary>
        Public Function Inverse() As Matrix3d
            Dim a(3, 7) As Double
            For i = 0 To 3
                For j = 0 To 3 : a(i, j) = E(i, j) : Next
                a(i, i + 4) = 1
            Next
            For c = 0 To 3
                Dim p = c
                For r = c + 1 To 3
                    If Math.Abs(a(r, c)) > Math.Abs(a(p, c)) Then p = r
                Next
                If Math.Abs(a(p, c)) < 1.0E-300 Then Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "singular matrix")
                For j = 0 To 7
                    Dim t = a(c, j) : a(c, j) = a(p, j) : a(p, j) = t
                Next
                Dim d = a(c, c)
                For j = 0 To 7 : a(c, j) /= d : Next
                For r = 0 To 3
                    If r <> c Then
                        Dim f = a(r, c)
                        For j = 0 To 7 : a(r, j) -= f * a(c, j) : Next
                    End If
                Next
            Next
            Dim v(15) As Double
            For i = 0 To 15 : v(i) = a(i \ 4, 4 + i Mod 4) : Next
            Return New Matrix3d(v)
        End Function
    End Structure

End Namespace
