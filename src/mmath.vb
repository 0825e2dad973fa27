' Plane geometry helpers on AutoCAD points for polygons stored as point collections, working on X
' and Y and setting Z to 0 in every point built. The public Tolerance is shared by all tolerant
' comparisons (CmpVal, CmpBE, CmpPoint, cmpArea), so changing it changes how every test here
' behaves. Several routines treat a polygon as a closed ring whose last point repeats the first,
' as CountUp, CountDown and the edge loops in PointOnArea show. CombinePolys joins an outer and an
' inner ring into one outline by way of the orientation, intersection and vertex tests.
Imports Autodesk.AutoCAD.Geometry
Module mmath
    Private Const PI2 = 2 * Math.PI
    Private Const PI2Neg = -2 * Math.PI
    Private Const PINeg = 0 - Math.PI
    ''' <summary>
    ''' Used as an absolute distance in drawing units. PointOnArea temporarily scales it down while
    ''' it runs.
    ''' </summary>
    Public Tolerance As Double = 0.01

    ''' <summary>
    ''' Averages the vertex coordinates, which is not the area centroid. An empty dictionary gives
    ''' 0/0, which is NaN for Doubles.
    ''' </summary>
    Public Function getMidPoint(ByVal pnts As Dictionary(Of String, Point3d)) As Point3d
        Dim x As Double = 0.0, y As Double = 0.0
        For Each p As KeyValuePair(Of String, Point3d) In pnts
            x += p.Value.X
            y += p.Value.Y
        Next
        Return New Point3d(x / pnts.Count, y / pnts.Count, 0)
    End Function
    Public Function getMidPoint(ByVal pnts As Point3dCollection) As Point3d
        Dim x As Double = 0.0, y As Double = 0.0
        For Each p As Point3d In pnts
            x += p.X
            y += p.Y
        Next
        Return New Point3d(x / pnts.Count, y / pnts.Count, 0)
    End Function
    Public Function GetDist2d(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
        Return Math.Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
    End Function

    Public Function GetDist2d(ByRef P1 As Point2d, ByRef P2 As Point2d) As Double
        Dim ret As Double = 0.0
        ret = Math.Sqrt(Math.Pow((P2.X - P1.X), 2) + Math.Pow((P2.Y - P1.Y), 2))
        Return ret
    End Function


    ''' <summary>
    ''' Returns the direction from p1 to p2 in radians within [0, 2π). Atan covers only (-π/2, π/2),
    ''' so the quadrant branches correct it; for example dx=-1, dy=-1 gives Atan(1)=π/4, plus π
    ''' gives 5π/4. Coincident points leave the default 0.
    ''' </summary>
    Public Function AngleFromXAxis(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Dim dx As Double, dy As Double

        dx = p2.X - p1.X
        dy = p2.Y - p1.Y

        If dx <> 0 Then
            AngleFromXAxis = Math.Atan(dy / dx)
        End If

        If dx < 0 And dy > 0 Then
            AngleFromXAxis = AngleFromXAxis + Math.PI
        ElseIf dx < 0 And dy < 0 Then
            AngleFromXAxis = AngleFromXAxis + Math.PI
        ElseIf dx > 0 And dy < 0 Then
            ' Fourth quadrant: Atan gives a negative value, so adding 2π moves it into the
            ' positive range.
            AngleFromXAxis = AngleFromXAxis + (2 * Math.PI)
        ElseIf dx > 0 And dy > 0 Then
            'nothing more
        ElseIf dx = 0 And dy > 0 Then
            AngleFromXAxis = Math.PI / 2
        ElseIf dx = 0 And dy < 0 Then
            AngleFromXAxis = Math.PI * 3 / 2
        ElseIf dy = 0 And dx < 0 Then
            AngleFromXAxis = Math.PI
        End If

    End Function

    ''' <summary>
    ''' Checks each edge, including the closing edge from the last point back to index 0. Both
    ''' segments are bounded, and a crossing that lands on a polygon vertex does not count. If no
    ''' edge qualifies the loop ends and the Boolean default False is returned.
    ''' </summary>
    Public Function doesLineCutPoly(ByVal poly As Point3dCollection, ByVal p1 As Point3d, ByVal p2 As Point3d) As Boolean
        For i As Integer = 0 To poly.Count - 1
            Dim polyLine1 As Point3d = poly(i)
            Dim polyLine2 As Point3d = poly(If(i + 1 < poly.Count, i + 1, 0))


            Dim schnitt As Point3d = IntersectionVector(polyLine1, polyLine2, p1, p2, False, False, False)
            ' IntersectionVector signals "no intersection" by leaving both coordinates at
            ' Double.MaxValue.
            If schnitt.X < Double.MaxValue AndAlso schnitt.Y < Double.MaxValue Then
                ' Wenn der Schnittpunkt kein Poligon Vertiz ist 
                If Not PointOnPolyVertex(poly, schnitt) Then
                    Return True
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Intersects line g11-g12 with line g21-g22. k2 is the parameter along the first line and k1
    ''' along the second. With Ext1 or Ext2 False, the matching line is limited to its segment, with
    ''' 0.01 slack at each end. Example: (0,0)-(2,0) against (1,-1)-(1,1) gives g12z=2, vlFaktor=1,
    ''' k1=0.5 and k2=0.5, so the result is (1,0).
    ''' </summary>
    Public Function IntersectionVector(ByVal g11 As Point3d, ByVal g12 As Point3d,
                                        ByVal g21 As Point3d, ByVal g22 As Point3d,
                                        Optional ByVal Ext1 As Boolean = True,
                                        Optional ByVal Ext2 As Boolean = False,
                                        Optional ByVal GetEndpoints As Boolean = True) As Point3d

        Dim schnittPunkt As New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Dim SchnittX As Double, SchnittY As Double, k1 As Double, k2 As Double
        Dim g1zA As Double, g2zA As Double, g1nA As Boolean, g2nA As Boolean, g12z As Double, vlFaktor As Double
        Dim vbKreuz As Boolean = False

        ' The first solve divides by the first line's X span. A nearly vertical first line
        ' therefore goes to the Y-based solve below.
        If Math.Abs((g12.X - g11.X)) > 0.001 Then
            g12z = (g22.Y - g21.Y) - (g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X))

            If g12z <> 0 Then
                vlFaktor = (g11.Y - g21.Y) + ((g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X)))
                k1 = vlFaktor / g12z
                k2 = ((g21.X - g11.X) / (g12.X - g11.X)) + (g22.X - g21.X) * k1 / (g12.X - g11.X)
            Else     'Geraden sind parallel
                g1nA = True
            End If
        Else
            g1nA = True
        End If

        ' The same system is solved using the Y span. If that is zero too, or the lines are
        ' parallel, g2nA blocks any result.
        If g1nA AndAlso (g12.Y - g11.Y) <> 0 Then
            g12z = (g22.X - g21.X) - (g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))

            If g12z <> 0 Then
                vlFaktor = (g11.X - g21.X) + ((g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y)))
                k1 = vlFaktor / g12z
                k2 = (g21.Y - g11.Y) / (g12.Y - g11.Y) + (g22.Y - g21.Y) * k1 / (g12.Y - g11.Y)
            Else     'Geraden sind parallel
                g2nA = True
            End If
        ElseIf g1nA AndAlso (g12.Y - g11.Y) = 0 Then
            g2nA = True
        End If


        ' Parameters become distances along each line, so the ±0.01 window below is measured in
        ' drawing units.
        Dim xint As Double = GetDist2d(g12, g11) * k2
        Dim xext As Double = GetDist2d(g22, g21) * k1


        If (xint >= -0.01 AndAlso xint <= GetDist2d(g12, g11) + 0.01) OrElse Ext1 Then
            If ((xext >= -0.01 AndAlso xext <= GetDist2d(g22, g21) + 0.01)) OrElse Ext2 Then
                If Not g2nA Then
                    SchnittX = g11.X + ((g12.X - g11.X) * k2)
                    SchnittY = g11.Y + ((g12.Y - g11.Y) * k2)
                    schnittPunkt = New Point3d(SchnittX, SchnittY, 0)
                    vbKreuz = True
                End If
            Else
            End If
        Else
        End If
        Return schnittPunkt
    End Function

    ''' <summary>
    ''' Rotates Varpoint counterclockwise about FixPoint by Angle radians with the standard rotation
    ''' matrix. Example: (2,0) about (1,0) by π/2 becomes (1,1).
    ''' </summary>
    Public Function RotateVector(ByVal FixPoint As Point3d,
                               ByVal Varpoint As Point3d,
                               ByVal Angle As Double) As Point3d
        Dim vPoint As Point3d = New Point3d(Varpoint.X - FixPoint.X,
                                            Varpoint.Y - FixPoint.Y, 0)
        Try
            Dim Xvar As Double = vPoint.X
            Dim Yvar As Double = vPoint.Y

            Dim Xtemp As Double = Xvar * (Math.Cos(Angle)) - Yvar * (Math.Sin(Angle))
            Dim Ytemp As Double = Xvar * (Math.Sin(Angle)) + Yvar * (Math.Cos(Angle))

            Xtemp += FixPoint.X
            Ytemp += FixPoint.Y
            Return New Point3d(Xtemp, Ytemp, 0)
        Catch ex As Exception

        End Try
    End Function

    Public Function RotateVector(ByVal FixPoint As Point2d,
                           ByVal Varpoint As Point2d,
                           ByVal Angle As Double) As Point2d
        Dim vPoint As Point3d = New Point3d(Varpoint.X - FixPoint.X,
                                            Varpoint.Y - FixPoint.Y, 0)
        Try
            Dim Xvar As Double = vPoint.X
            Dim Yvar As Double = vPoint.Y

            Dim Xtemp As Double = Xvar * (Math.Cos(Angle)) - Yvar * (Math.Sin(Angle))
            Dim Ytemp As Double = Xvar * (Math.Sin(Angle)) + Yvar * (Math.Cos(Angle))

            Xtemp += FixPoint.X
            Ytemp += FixPoint.Y
            Return New Point2d(Xtemp, Ytemp)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds up the signed turn at each vertex, with each turn normalised into [-π, π]. A closed
    ''' ring sums to about +2π when counterclockwise, and such a ring is reversed. A clockwise ring
    ''' is returned unchanged.
    ''' </summary>
    Private Function PolyRottoUZS(ByVal poly As Point3dCollection) As Point3dCollection
        Dim cnt As Double = 0
        For i As Integer = 0 To poly.Count - 2
            ' CountUp and CountDown skip the repeated closing point, so vertex 0's neighbours are
            ' index 1 and index Count-2.
            Dim ang1 As Double = AngleFromXAxis(poly(i), poly(CountUp(i, poly.Count)))
            Dim ang2 As Double = AngleFromXAxis(poly(CountDown(i, poly.Count)), poly(i))
            Dim winkel As Double = ang1 - ang2

            If winkel > Math.PI Then winkel -= PI2
            If winkel < PINeg Then winkel += PI2
            cnt += winkel
        Next
        If cnt > 0 Then
            Dim retPoly As New Point3dCollection
            For i As Integer = poly.Count - 1 To 0 Step -1
                retPoly.Add(poly(i))
            Next
            Return retPoly
        End If
        Return poly
    End Function
    ''' <summary>
    ''' Mirror of PolyRottoUZS: it reverses the ring when the turn sum is negative, so the result
    ''' runs counterclockwise.
    ''' </summary>
    Private Function PolyRotAgainstUZS(ByVal poly As Point3dCollection) As Point3dCollection
        Dim cnt As Double = 0
        For i As Integer = 0 To poly.Count - 2
            Dim ang1 As Double = AngleFromXAxis(poly(i), poly(CountUp(i, poly.Count)))
            Dim ang2 As Double = AngleFromXAxis(poly(CountDown(i, poly.Count)), poly(i))
            Dim winkel As Double = ang1 - ang2

            If winkel > Math.PI Then winkel -= PI2
            If winkel < PINeg Then winkel += PI2
            cnt += winkel
        Next
        If cnt < 0 Then
            Dim retPoly As New Point3dCollection
            For i As Integer = poly.Count - 1 To 0 Step -1
                retPoly.Add(poly(i))
            Next
            Return retPoly
        End If
        Return poly
    End Function
    ''' <summary>
    ''' The point counts as doubled only if it matches two or more entries, because it always
    ''' matches itself once.
    ''' </summary>
    Private Function isDoublePoint(ByVal point As Point3d, ByVal Poly As Point3dCollection) As Boolean
        Dim Cnt As Integer = 0
        For Each p As Point3d In Poly
            If CmpPoint(point, p) Then
                Cnt += 1
            End If
        Next
        If Cnt > 1 Then
            isDoublePoint = True
        End If
    End Function
    ''' <summary>
    ''' Orients the outer ring clockwise and the inner ring counterclockwise. It then bridges them
    ''' at the closest vertex pair whose connecting segment does not cut the outer ring and whose
    ''' outer vertex is not repeated. The "&lt;=" means the last pair with an equal distance wins.
    ''' </summary>
    Public Function CombinePolys(ByVal OuterPoly As Point3dCollection,
                                 ByVal InnerPoly As Point3dCollection) As Point3dCollection
        Dim rPoly As Point3dCollection
        Dim kdist As Double = Double.MaxValue
        Dim kon As Integer = -1
        Dim kin As Integer = -1
        If InnerPoly.Count > 0 Then
            OuterPoly = KilldoublePoints(OuterPoly)
            InnerPoly = KilldoublePoints(InnerPoly)

            OuterPoly = PolyRottoUZS(OuterPoly)
            InnerPoly = PolyRotAgainstUZS(InnerPoly)
            'getting the smallest way
            For i As Integer = 0 To OuterPoly.Count - 1
                For j As Integer = 0 To InnerPoly.Count - 1
                    Dim v As Double = GetDist2d(OuterPoly(i), InnerPoly(j))
                    If v <= kdist Then

                        If Not doesLineCutPoly(OuterPoly, OuterPoly(i), InnerPoly(j)) Then
                            If Not isDoublePoint(OuterPoly(i), OuterPoly) Then
                                kdist = v : kon = i : kin = j
                            End If

                        End If
                    End If
                Next
            Next
            Dim retcol As New Point3dCollection
            ' Outer 0..kon, inner kin..end, inner 0..kin, outer kon..end. For example, outer count
            ' 5, kon=2, inner count 4, kin=1 gives outer 0,1,2, then inner 1,2,3,0,1, then outer
            ' 2,3,4. The bridge is walked in both directions, and the final KilldoublePoints drops
            ' adjacent repeats such as a closing point.
            For i As Integer = 0 To kon : retcol.Add(OuterPoly(i)) : Next
            For i As Integer = kin To InnerPoly.Count - 1 : retcol.Add(InnerPoly(i)) : Next
            For i As Integer = 0 To kin : retcol.Add(InnerPoly(i)) : Next
            For i As Integer = kon To OuterPoly.Count - 1 : retcol.Add(OuterPoly(i)) : Next
            'connect all
            rPoly = retcol
        Else
            rPoly = OuterPoly
        End If


        Return KilldoublePoints(rPoly)
    End Function

    'Abschnitt-Function
    Public Function KilldoublePoints(ByVal vertizes As Point3dCollection) As Point3dCollection
        Dim retVertizes As New Point3dCollection
        If vertizes Is Nothing Then Return Nothing

        Dim Cnt As Integer = 0
        For Each p As Point3d In vertizes
            Cnt += 1
            If retVertizes.Count = 0 OrElse Not CmpPoint(p, retVertizes(retVertizes.Count - 1)) Then
                retVertizes.Add(p)
            Else
                'Killing Double Points
            End If
        Next
        Return retVertizes
    End Function
    ''' <summary>
    ''' True when the point is inside by winding number or lies on an edge.
    ''' </summary>
    Public Function PointInOnArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean
        Return PointInArea(tPoint, Vertizes) OrElse PointOnArea(Vertizes, tPoint)
    End Function
    ''' <summary>
    ''' Tests vertices 0..Count-2, leaving out the repeated closing point. Each tested vertex must
    ''' be strictly inside; a vertex on the outer boundary makes the result False.
    ''' </summary>
    Public Function IsCompInArea(ByVal OuterArea As Point3dCollection,
                              ByVal InnerArea As Point3dCollection) As Boolean
        Dim Res As Boolean = True
        For i As Integer = 0 To InnerArea.Count - 2
            If (PointInArea(InnerArea(i), OuterArea) AndAlso Not (PointOnArea(OuterArea, InnerArea(i)))) Then

            Else
                Res = False
                Exit For
            End If
        Next
        Return Res
    End Function
    ''' <summary>
    ''' Order-insensitive and not one-to-one: each Area1 point needs some Area2 point within
    ''' Tolerance on both axes, and the equal counts are the only size check.
    ''' </summary>
    Public Function cmpArea(ByVal Area1 As Point3dCollection, ByVal Area2 As Point3dCollection) As Boolean
        If Area1.Count <> Area2.Count Then Return False
        Dim RetBool As Boolean = True
        For Each Pnt1 As Point3d In Area1
            Dim fnd As Boolean = False
            For Each Pnt2 As Point3d In Area2
                If Pnt1.X > Pnt2.X - Tolerance AndAlso Pnt1.X < Pnt2.X + Tolerance Then
                    If Pnt1.Y > Pnt2.Y - Tolerance AndAlso Pnt1.Y < Pnt2.Y + Tolerance Then
                        fnd = True
                    End If
                End If
            Next
            If Not fnd Then
                RetBool = False
                Exit For
            End If
        Next
        Return RetBool
    End Function
    ''' <summary>
    ''' Winding-number test. It sums the angle changes seen from tPoint along the ring, including
    ''' the closing step back to vertex 0, and divides by π. Outside gives 0. One loop around gives
    ''' ±2, which is even, so the result is True.
    ''' </summary>
    Public Function PointInArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean
        Dim gesw As Double = 0
        Dim Cnt As Integer
        Dim Summand As Double
        Dim WinkelS As Double = AngleFromXAxis(tPoint, Vertizes(0))
        Dim WinkelN As Double = WinkelS
        Dim WinkelA As Double
        For Cnt = 0 To Vertizes.Count - 2
            WinkelA = WinkelN
            WinkelN = AngleFromXAxis(tPoint, Vertizes(Cnt + 1))
            Summand = WinkelN - WinkelA
            ' Wraps each step into (-π, π] so that a jump across the 0/2π seam counts as a small
            ' turn.
            If Summand <= PINeg Then
                Summand += PI2
            ElseIf Summand > Math.PI Then
                Summand += PI2Neg
            End If
            gesw += Summand
        Next Cnt
        Summand = WinkelS - WinkelN
        If Summand <= PINeg Then
            Summand += PI2
        ElseIf Summand > Math.PI Then
            Summand -= PI2
        End If
        gesw += Summand
        gesw /= Math.PI
        If Math.Abs(gesw) < 0.0001 Then Return False
        If (Math.Abs(Math.Round(gesw, 6)) Mod 2 < 0.0001) Then
            Return True
        End If
        Return False
        End Function
    Public Function PointOnArea(ByRef tArea As Point3dCollection, ByRef tPnt As Point3d) As Boolean
        ' Uses a tolerance 100 times tighter for the edge-distance test, so with the default 0.01
        ' it becomes 0.0001. The restore below depends on reaching that line.
        Tolerance *= 0.01
        Dim RetPoint As Boolean = False
        ' Checks edges i to i+1 only, so the closing edge exists only if the last point repeats
        ' the first.
        For i As Integer = 0 To tArea.Count - 2
            Dim p1 As Point3d = tArea(i)
            Dim p2 As Point3d = tArea(i + 1)
            Dim vPnt As Point3d = Nothing

            ' NormalDist returns -1 when the foot of the perpendicular lies off the segment, and
            ' -1 never compares equal to 0.
            If CmpVal(NormalDist(p1, p2, tPnt, vPnt), 0.0) Then
                RetPoint = True
                Exit For
            End If
        Next
        Tolerance *= 100
        Return RetPoint
    End Function
    ''' <summary>
    ''' Builds a unit step perpendicular to gp1-gp2 from Pnt and intersects that unbounded line with
    ''' the bounded segment. The foot is returned through vPoint, which is reset when the foot fails
    ''' PointOnLine.
    ''' </summary>
    Public Function NormalDist(ByRef gp1 As Point3d, ByRef gp2 As Point3d,
                                       ByRef Pnt As Point3d, ByRef vPoint As Point3d) As Double
        Dim dWink As Double = AngleFromXAxis(gp1, gp2) + Math.PI / 2
        Dim sPnt As Point3d = Polarpoint(Pnt, dWink, 1)
        vPoint = IntersectionVector(Pnt, sPnt, gp1, gp2, True, False, False)
        If PointOnLine(gp1, gp2, vPoint) Then
            Return GetDist2d(Pnt, vPoint)
        Else
            vPoint = Nothing
            Return -1.0
        End If
    End Function
    Public Function PointOnPolyVertex(ByVal poly As Point3dCollection, ByVal p1 As Point3d) As Boolean
        For i As Integer = 0 To poly.Count - 1
            If CmpPoint(poly(i), p1) Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function Polarpoint(ByVal P As Point3d, ByVal w As Double, ByVal d As Double) As Point3d
        Return New Point3d(P.X + Math.Cos(w) * d, P.Y + Math.Sin(w) * d, 0)
    End Function
    ''' <summary>
    ''' First requires Pnt inside the tolerant bounding box of g1-g2, then compares slopes. If no
    ''' branch matches, the Boolean default False is returned.
    ''' </summary>
    Public Function PointOnLine(ByVal g1 As Point3d, ByVal g2 As Point3d, ByVal Pnt As Point3d) As Boolean
        If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            Dim nt1, nt2 As Double
            ' Double division does not throw: a vertical segment gives Infinity, and Pnt equal to
            ' g1 gives 0/0 = NaN. The NaN case fails CmpVal and is caught by the CmpPoint branch.
            nt1 = (g2.Y - g1.Y) / (g2.X - g1.X)
            nt2 = (Pnt.Y - g1.Y) / (Pnt.X - g1.X)

            If CmpVal(nt1, nt2) OrElse (Double.IsInfinity(nt1) AndAlso Double.IsInfinity(nt2)) Then
                Return True
            ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
                Return True
            ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
                Return True
            ElseIf CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt) Then
                Return True
            End If
        Else
            Return False
        End If
    End Function
    Public Function CmpVal(ByVal Val1 As Double,
                           ByVal Val2 As Double) As Boolean
        Return (Val1 > (Val2 - Tolerance) AndAlso Val1 < (Val2 + Tolerance))
    End Function
    ''' <summary>
    ''' Tolerant "between" test that works whichever of Val1 and Val2 is larger.
    ''' </summary>
    Public Function CmpBE(ByVal Val1 As Double,
                          ByVal Val2 As Double,
                          ByVal CheckVal As Double) As Boolean
        If Val1 < Val2 Then
            If (CheckVal > (Val1 - Tolerance) AndAlso CheckVal < (Val2 + Tolerance)) Then
                Return True
            Else
                Return False
            End If
        Else
            If (CheckVal < (Val1 + Tolerance) AndAlso CheckVal > (Val2 - Tolerance)) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Public Function CmpPoint(ByVal Pnt1 As Point3d,
                             ByVal Pnt2 As Point3d) As Boolean
        Return GetDist2d(Pnt1, Pnt2) < Tolerance
    End Function
    ''' <summary>
    ''' Wraps past the end to index 1 rather than 0, because index Count-1 repeats index 0 in a
    ''' closed ring. For example, 3 with count 4 gives 1.
    ''' </summary>
    Public Function CountUp(ByVal val As Integer,
                            ByVal colCnt As Integer) As Integer
        val += 1
        If Not val < colCnt Then val = 1
        Return val
    End Function
    ''' <summary>
    ''' Wraps before the start to Count-2, skipping the repeated closing point; for example, 0 with
    ''' count 5 gives 3.
    ''' </summary>
    Public Function CountDown(ByVal val As Integer,
                           ByVal colCnt As Integer) As Integer
        val -= 1
        If Not val > -1 Then val = colCnt - 2
        Return val
    End Function
End Module
