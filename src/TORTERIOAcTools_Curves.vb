Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    Partial Public Class TORTERIOAcTools

        ''' <summary>Where the two entities meet (Mode: on both as drawn, or extended).</summary>
        Public Shared Function getIntersectPoints(ByVal Ent1 As Entity, ByVal Ent2 As Entity, ByVal Mode As Intersect) As Point3dCollection
            Dim pts As New Point3dCollection
            Ent1.IntersectWith(Ent2, Mode, pts, IntPtr.Zero, IntPtr.Zero)
            Return pts
        End Function

    End Class

    ''' <summary>Curves as point lists.</summary>
    Public Class TORTERIOCurveSegmented

        ''' <summary>
        ''' The curve's points in order: the vertices of straight segments, and arcs (polyline bulges,
        ''' arcs, circles) cut into chords that stray at most ArcTolerance from the arc and are at
        ''' most MaxChordLength long. The end point is always added, so a closed curve repeats its
        ''' first point.
        ''' </summary>
        Public Shared Function CurveToPoints_SegArcsOnly(ByVal Crv As Curve, ByVal ArcTolerance As Double, ByVal MaxChordLength As Double) As Point3dCollection
            Dim pts As New Point3dCollection
            Dim pl As Polyline = TryCast(Crv, Polyline)
            If pl IsNot Nothing Then
                For i As Integer = 0 To pl.NumberOfVertices - If(pl.Closed, 1, 2)
                    addArcPoints(pts, Crv, i, i + 1, 4 * Math.Atan(pl.GetBulgeAt(i)), ArcTolerance, MaxChordLength)
                Next
            ElseIf TypeOf Crv Is Arc OrElse TypeOf Crv Is Circle Then
                addArcPoints(pts, Crv, Crv.StartParam, Crv.EndParam, Crv.EndParam - Crv.StartParam, ArcTolerance, MaxChordLength)
            ElseIf TypeOf Crv Is Line Then
                pts.Add(Crv.StartPoint)
            Else
                For p As Integer = CInt(Crv.StartParam) To CInt(Crv.EndParam) - 1
                    pts.Add(Crv.GetPointAtParameter(p))
                Next
            End If
            pts.Add(Crv.GetPointAtParameter(Crv.EndParam))
            Return pts
        End Function

        ''' <summary>Adds the points from parameter P0 up to (not including) P1 of a segment with the
        ''' sweep angle Sweep (0: straight, only its start).</summary>
        Private Shared Sub addArcPoints(ByVal pts As Point3dCollection, ByVal Crv As Curve, ByVal P0 As Double, ByVal P1 As Double, ByVal Sweep As Double, ByVal ArcTolerance As Double, ByVal MaxChordLength As Double)
            Dim n As Integer = 1
            If Sweep <> 0 Then
                Dim len As Double = Crv.GetDistanceAtParameter(P1) - Crv.GetDistanceAtParameter(P0)
                Dim radius As Double = len / Math.Abs(Sweep)
                Dim maxAngle As Double = If(ArcTolerance > 0 AndAlso ArcTolerance < radius, 2 * Math.Acos(1 - ArcTolerance / radius), Math.PI / 2)
                n = Math.Max(CInt(Math.Ceiling(Math.Abs(Sweep) / maxAngle)), If(MaxChordLength > 0, CInt(Math.Ceiling(len / MaxChordLength)), 1))
            End If
            For k As Integer = 0 To n - 1
                pts.Add(Crv.GetPointAtParameter(P0 + (P1 - P0) * k / n))
            Next
        End Sub

    End Class

End Namespace
