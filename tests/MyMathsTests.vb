' Figures worked by hand; angles in radians. MyMaths and MyCurve are Friend (InternalsVisibleTo).
Public Class MyMathsTests
    Private ReadOnly m As New MyMaths
    Private Const PI As Double = Math.PI

    Private Shared Sub Near(ByVal p As PointF, ByVal x As Double, ByVal y As Double)
        Assert.Equal(x, p.X, 0.001)
        Assert.Equal(y, p.Y, 0.001)
    End Sub

    Private Shared Function Ln(x1 As Single, y1 As Single, x2 As Single, y2 As Single) As MyCurve
        Return New MyCurve(New PointF(x1, y1), New PointF(x2, y2))
    End Function

    ' Line (0,0)-(10,0), then a left turn on the circle (10,5) r 5 walked from (10,0) to (15,5)
    ' (negative radius: walked startPoint to endPoint), then line (15,5)-(15,15). Length 10 + 2.5*PI + 10.
    Private Shared Function Chain() As List(Of MyCurve)
        Return New List(Of MyCurve) From {Ln(0, 0, 10, 0), New MyCurve(New PointF(10, 5), -5, -PI / 2, 0), Ln(15, 5, 15, 15)}
    End Function

    <Fact>
    Sub LineEquations()
        Assert.Equal({1.0F, -1.0F, 1.0F}, m.LineNormalEquation(New PointF(1, 2), PI / 4), New SingleNear)
        Assert.Equal({1.0F, 0, -3.0F}, m.LineNormalEquation(New PointF(3, 5), PI / 2), New SingleNear)
        Assert.Equal({0, 1.0F, -5.0F}, m.LineNormalEquation(New PointF(3, 5), PI), New SingleNear)
        Assert.Equal({1.0F, -1.0F, 1.0F}, m.LineNormalEquation(New PointF(0, 1), New PointF(1, 2)), New SingleNear)
        ' y = x + 1 moved 1 to the side of larger x-intercept: C = 1 - 1.414; -1 the other way.
        Assert.Equal(-0.41421, m.LineNormalEquation(New PointF(0, 1), New PointF(1, 2), 1)(2), 4)
        Assert.Equal(2.41421, m.LineNormalEquation(New PointF(0, 1), New PointF(1, 2), -1)(2), 4)
        Assert.Equal({0, 1.0F, -3.0F}, m.LineNormalEquation(New PointF(0, 1), New PointF(5, 1), 2), New SingleNear)
        ' Perpendicular bisector of (0,0)-(2,0) is x = 1; coincident points have none.
        Assert.Equal({1.0F, 0, -1.0F}, m.VerticalBisector(New PointF(0, 0), New PointF(2, 0)), New SingleNear)
        Assert.Empty(m.VerticalBisector(New PointF(1, 1), New PointF(1, 1)))
    End Sub

    <Fact>
    Sub Intersections()
        Near(m.LinesIntersection({1, -1, 0}, {0, 1, -2}), 2, 2)
        Near(m.LinesIntersection({1, 0, -3}, {1, -1, 1}), 3, 4)
        Near(m.LineCircleIntersection({0, 1, -1}, New PointF(0, 0), 2, False), -1.7320508, 1)
        Near(m.LineCircleIntersection({0, 1, -1}, New PointF(0, 0), 2, True), 1.7320508, 1)
        ' x + y = 12 against the circle (5,5) r 5: foot (6,6), half chord sqrt(23), crossings 6 -/+ 3.39116.
        Near(m.LineCircleIntersection({1, 1, -12}, New PointF(5, 5), 5, False), 2.60884, 9.39116)
        Near(m.LineCircleIntersection({1, 1, -12}, New PointF(5, 5), 5, True), 9.39116, 2.60884)
        Dim r = m.TwoCircleIntersection(New PointF(0, 0), New PointF(6, 0), 5, 5, False)
        Near(r(0), 3, 4)
        Assert.Equal(Math.Acos(0.6), r(1), 4)
        Near(m.TwoCircleIntersection(New PointF(0, 0), New PointF(6, 0), 5, 5, True)(0), 3, -4)
    End Sub

    <Fact>
    Sub ParallelMissingTouchingAndContainedFigures()
        Assert.True(m.LinesIntersection({1, -1, 0}, {1, -1, 3}).IsEmpty)
        Assert.True(m.LinesIntersection({1, 0, -1}, {1, 0, -2}).IsEmpty)
        Assert.True(m.LineCircleIntersection({0, 1, -5}, New PointF(1, 1), 2, False).IsEmpty)
        ' Outer touch at (5,0); inner touch with r1 < r2 on the far side of o1, at (-3,0).
        Near(m.TwoCircleIntersection(New PointF(0, 0), New PointF(10, 0), 5, 5, False)(0), 5, 0)
        Near(m.TwoCircleIntersection(New PointF(0, 0), New PointF(2, 0), 3, 5, False)(0), -3, 0)
        Assert.Empty(m.TwoCircleIntersection(New PointF(0, 0), New PointF(1, 0), 1, 5, False, True))
        Assert.Empty(m.TwoCircleIntersection(New PointF(0, 0), New PointF(10, 0), 1, 1, False, True))
        Dim o As New PointF(0, 0)
        Assert.Equal(0US, m.TwoCCTangent(0, False, o, New PointF(2, 0), 3, 5)(0))
        Assert.Equal(1US, m.TwoCCTangent(0, False, o, New PointF(8, 0), 3, 5)(0))
        Assert.Equal(2US, m.TwoCCTangent(0, False, o, New PointF(4, 0), 3, 5)(0))
        Assert.Equal(3US, m.TwoCCTangent(0, False, o, New PointF(9, 0), 3, 5)(0))
        Assert.Equal(4US, m.TwoCCTangent(0, False, o, New PointF(1, 0), 3, 5)(0))
        ' Boxes: missing circles, no tangent of contained circles, no fillet of touching arcs.
        Dim res As Object = Nothing
        Assert.Single(CloseBoxes(Sub() res = m.TwoCircleIntersection(o, New PointF(10, 0), 1, 1, False)))
        Assert.Empty(res)
        Assert.Single(CloseBoxes(Sub() res = m.TwoCCTangent(1, False, o, New PointF(1, 0), 3, 5)))
        Assert.Empty(res)
        Assert.Single(CloseBoxes(Sub() res = m.Fillet(New MyCurve(o, 5, 0, 1), New MyCurve(New PointF(8, 0), 3, 2, 3), 1)))
        Assert.Null(res)
    End Sub

    <Fact>
    Sub AnglesAndLengths()
        Dim a As Single
        Assert.Equal(Math.Sqrt(2), m.LineLenAndAng(New PointF(0, 0), New PointF(-1, -1), a), 4)
        Assert.Equal(1.25 * PI, a, 4)
        Assert.Equal(2, m.LineLenAndAng(New PointF(0, 0), New PointF(0, -2), a), 4)
        Assert.Equal(1.5 * PI, a, 4)
        Assert.Equal(PI / 3, m.CenterAngle(New PointF(1, 0), New PointF(2, 0), 1), 4)
        Assert.Equal(PI / 2, m.ArcCos(3, 4, 5), 4)
        Assert.Equal(PI / 6, m.ArcSin(10, 10), 4)
        Assert.Equal(PI / 6, m.ArcSin(1, 2, PI / 2), 4)
        ' Height 5 above the center on radius 10, in each quadrant's arc; a first-quadrant arc below it gives -1.
        Assert.Equal(PI / 6, m.ArcPointAngle(New PointF(0, 0), 0, PI / 2, 10, 5), 4)
        Assert.Equal(5 * PI / 6, m.ArcPointAngle(New PointF(0, 0), PI / 2, PI, 10, 5), 4)
        Assert.Equal(7 * PI / 6, m.ArcPointAngle(New PointF(0, 0), PI, 1.5 * PI, 10, -5), 4)
        Assert.Equal(-1, m.ArcPointAngle(New PointF(0, 0), 0, PI / 2, 10, -5), 4)
    End Sub

    <Fact>
    Sub Tangents()
        Dim t = m.TwoCCTangent(1, False, New PointF(0, 0), New PointF(4, 0), 4, 2)
        Assert.Equal(PI / 3, t(0), 4)
        Near(t(2), 2, 3.4641)
        Near(t(3), 5, 1.7321)
        ' With r1 < r2, (0,0) r 2 and (4,0) r 4: acos(-2/4) = 2*PI/3, touching at (-1,1.732) and (2,3.464).
        t = m.TwoCCTangent(1, False, New PointF(0, 0), New PointF(4, 0), 2, 4)
        Assert.Equal(2 * PI / 3, t(0), 4)
        Near(t(2), -1, 1.7321)
        Near(t(3), 2, 3.4641)
        ' Inner tangent of (0,0) r 4 and (10,0) r 2: acos(6/10), touching at (2.4,3.2) and (8.8,-1.6).
        t = m.TwoCCTangent(2, False, New PointF(0, 0), New PointF(10, 0), 4, 2)
        Assert.Equal(Math.Acos(0.6) - PI, t(1), 4)
        Near(t(2), 2.4, 3.2)
        Near(t(3), 8.8, -1.6)
        t = m.PointTangentCircle(New PointF(2, 0), New PointF(0, 0), 1, False)
        Near(t(0), 0.5, 0.8660254)
        Assert.Equal(PI / 3, t(1), 4)
        Near(m.PointTangentCircle(New PointF(2, 0), New PointF(0, 0), 1, True)(0), 0.5, -0.8660254)
        Assert.Empty(m.PointTangentCircle(New PointF(0.5, 0), New PointF(0, 0), 1, False))
    End Sub

    <Fact>
    Sub Fillets()
        ' Corner of rays 0 and PI/2 at (0,0), r 1: center (1,1), from PI to 1.5*PI.
        Dim f = m.Fillet(1, New PointF(0, 0), New PointF(2, 0), New PointF(0, 2))
        Near(f.center, 1, 1)
        Assert.Equal(PI, f.startAng, 4)
        Assert.Equal(1.5 * PI, f.endAng, 4)
        Assert.Equal(PI / 2, f.length, 4)
        ' Opposite rays form no corner.
        Assert.Null(m.Fillet(1, New PointF(0, 0), New PointF(5, 0), New PointF(-5, 0)))
        ' Crossing arcs (0,0) r 10 and (8,0) r 5, fillet 2: offset circles 8 and 3 meet at
        ' 8*(119/128, -0.36835) = (7.4375,-2.94679); it touches circle 2 at (7.0625,-4.91132) and
        ' circle 1 at (9.296875,-3.68349), 1.38218 rad apart.
        f = m.Fillet(New MyCurve(New PointF(0, 0), 10, 0, PI), New MyCurve(New PointF(8, 0), 5, 0, PI), 2)
        Near(f.center, 7.4375, -2.94679)
        Near(f.startPoint, 7.0625, -4.91132)
        Near(f.endPoint, 9.296875, -3.68349)
        Assert.Equal(2 * 1.38218, f.length, 3)
        ' Apart arcs (0,0) r 5 and (12,0) r 3, fillet 6 around circle 2: center (10.667,-2.687), 11 from
        ' (0,0), touching circle 1 at 5/11 of it.
        f = m.Fillet(New MyCurve(New PointF(0, 0), 5, 0, PI / 2), New MyCurve(New PointF(12, 0), 3, PI / 2, PI), 6)
        Near(f.endPoint, 4.84848, -1.22155)
        Assert.Equal(10.70725, f.length, 0.001)
        ' Both negative, (0,0) r -10 and (12,0) r -6, fillet 1: center (7.333,5.217), 9 from (0,0),
        ' touching circle 1 at 10/9 of it. A zero radius is refused with a box.
        f = m.Fillet(New MyCurve(New PointF(0, 0), -10, 0, PI), New MyCurve(New PointF(12, 0), -6, 0, PI), 1)
        Near(f.endPoint, 8.14815, 5.79721)
        Assert.Single(CloseBoxes(Sub() f = m.Fillet(New MyCurve(New PointF(0, 0), 10, 0, PI), New MyCurve(New PointF(12, 0), 6, 0, PI), 0)))
        Assert.Null(f)
        ' Arc (0,0) r 10 over the first quadrant and line x = 6 downward, fillet 2 on the
        ' center's side: center (4, 6.928), from the line at (6, 6.928) (angle 0) to the arc at PI/3.
        Dim line = Ln(6, 20, 6, 0)
        f = m.Fillet(New MyCurve(New PointF(0, 0), 10, 0, PI / 2), line, 2, -1)
        Near(f.center, 4, 6.9282)
        Assert.Equal(2, f.radius)
        Near(f.startPoint, 6, 6.9282)
        Near(f.endPoint, 5, 8.6603)
        Assert.Equal(2 * PI / 3, f.length, 4)
        Near(line.startPoint, 6, 6.9282)
        ' Over the second quadrant, line y = 6 leftward: the center (6.928,4) at PI/6 is off the arc.
        line = Ln(20, 6, 0, 6)
        Assert.Null(m.Fillet(New MyCurve(New PointF(0, 0), 10, PI / 2, PI), line, 2, -1))
        Near(line.startPoint, 20, 6)
        ' Through (1,0), tangent to x = 0 walked downward: center (5,-3), contact (0,-3).
        line = Ln(0, 10, 0, -10)
        f = m.PointLineFillet(line, New PointF(1, 0), 5, True, 1)
        Near(f.center, 5, -3)
        Assert.Equal(-5, f.radius)
        Near(f.startPoint, 1, 0)
        Near(f.endPoint, 0, -3)
        Assert.Equal(5 * Math.Atan(0.75), f.length, 3)
        Near(line.startPoint, 0, -3)
    End Sub

    <Fact>
    Sub ApexVertexFilletOnACornerOrAsAV()
        ' Side (0,20)-(0,0) meets the apex line (0,0)-(20,0): fillet 10 centered (10,10).
        Dim aSide = Ln(0, 0, 20, 0)
        Dim index As UShort = 0
        Dim f = m.ApexVetexFillet(New List(Of MyCurve) From {Ln(0, 20, 0, 0)}, aSide, index, 10)
        Near(f.center, 10, 10)
        Near(aSide.startPoint, 10, 0)
        ' A side too sharp for any radius from 10 down to 5: the V corner through (1,0), left of the
        ' apex line (0,10)-(0,-10), as PointLineFillet gives it.
        aSide = Ln(0, 10, 0, -10)
        Assert.Equal(0, aSide.PointPosition(New PointF(1, 0), False))
        f = m.ApexVetexFillet(New List(Of MyCurve) From {Ln(1, 0, 0, 10)}, aSide, index, 10)
        Near(f.center, 5, -3)
        Near(aSide.startPoint, 0, -3)
        ' The point on the right: no V corner.
        Assert.Null(m.ApexVetexFillet(New List(Of MyCurve) From {Ln(-1, 0, 0, 10)}, Ln(0, 10, 0, -10), index, 10))
    End Sub

    <Fact>
    Sub FilletRadiusTooLarge()
        Assert.Null(m.Fillet(3, New PointF(0, 0), New PointF(2, 0), New PointF(0, 2)))
        Assert.Null(m.Fillet(New MyCurve(New PointF(0, 0), 10, 0, PI / 2), Ln(6, 20, 6, 0), 7, -1))
        Dim res As MyCurve = Nothing
        Assert.Single(CloseBoxes(Sub() res = m.Fillet(New MyCurve(New PointF(0, 0), 10, 0, PI), New MyCurve(New PointF(8, 0), 5, 0, PI), 6)))
        Assert.Null(res)
        ' The fillet would touch the line past its end (the line runs only from y 20 to y 10).
        Assert.Single(CloseBoxes(Sub() res = m.Fillet(New MyCurve(New PointF(0, 0), 10, 0, PI / 2), Ln(6, 20, 6, 10), 2, -1)))
        Assert.Null(res)
    End Sub

    <Fact>
    Sub CircleThroughThreePoints()
        ' (6,11), (9.536,9.536), (11,6) lie on the circle (6,6) r 5: a quarter, 2.5*PI long, either way round.
        Dim c = m.ThreePointCircle(New PointF(6, 11), New PointF(9.535534, 9.535534), New PointF(11, 6), False)
        Near(c.center, 6, 6)
        Assert.Equal(5, c.radius, 4)
        Near(c.startPoint, 11, 6)
        Near(c.endPoint, 6, 11)
        Assert.Equal(2.5 * PI, c.length, 3)
        c = m.ThreePointCircle(New PointF(11, 6), New PointF(9.535534, 9.535534), New PointF(6, 11), False)
        Assert.Equal(2.5 * PI, c.length, 3)
        ' A level chord (1,6)-(11,6) makes a vertical bisector.
        c = m.ThreePointCircle(New PointF(6, 11), New PointF(11, 6), New PointF(1, 6), False)
        Near(c.center, 6, 6)
        Assert.Equal(5, c.radius, 4)
        Assert.Null(m.ThreePointCircle(New PointF(1, 1), New PointF(2, 2), New PointF(3, 3), False))
        ' A center at (0, 0), where LinesIntersection also answers parallel lines.
        Near(m.ThreePointCircle(New PointF(5, 0), New PointF(0, -5), New PointF(-5, 0), False).center, 0, 0)
    End Sub

    <Fact>
    Sub OffsetChain()
        ' 1 to the left: (0,1)-(10,1), the arc shrinks to r 4, (14,5)-(14,15); all still joined.
        Dim c = Chain()
        m.CurvesOffset(c, 1, True)
        Near(c(0).endPoint, 10, 1)
        Assert.Equal(-4, c(1).radius, 4)
        Near(c(1).startPoint, 10, 1)
        Near(c(1).endPoint, 14, 5)
        Near(c(2).startPoint, 14, 5)
        Assert.Equal(20 + 2 * PI, m.curvesLen(c), 3)
        ' 1 to the right grows the arc to r 6.
        c = Chain()
        m.CurvesOffset(c, -1)
        Near(c(1).endPoint, 16, 5)
        Near(c(2).startPoint, 16, 5)
        ' 6 to the left passes the arc's center: it is cleared, from a list and from an array.
        c = Chain()
        m.CurvesOffset(c, 6)
        Assert.Equal(2, c.Count)
        Near(c(1).startPoint, 9, 5)
        Dim arr As MyCurve() = Chain().ToArray()
        m.CurvesOffset(arr, 6)
        Assert.Null(arr(1))
    End Sub

    <Fact>
    Sub CutDivideAndFindOnChain()
        ' Height 2.5 lies on the arc, PI/3 past its start: (10 + 2.5*sqrt3, 2.5).
        Dim p As New PointF(14.330127, 2.5)
        Near(m.PointOfCurves(Chain(), 2.5, False), p.X, p.Y)
        Near(m.PointOfCurves(Chain(), 2.5, True), p.X, p.Y)
        Assert.True(m.PointOfCurves(Chain(), 20, False).IsEmpty)
        ' 12 along: 2 into the arc, 0.4 rad past -PI/2; 3 back from the end: (15,12) on line 2.
        Dim r = m.PointOfCurves(False, Chain(), 12)
        Near(r(0), 10 + 5 * Math.Cos(0.4 - PI / 2), 5 + 5 * Math.Sin(0.4 - PI / 2))
        Assert.Equal(1, r(1))
        r = m.PointOfCurves(True, Chain(), 3)
        Near(r(0), 15, 12)
        Assert.Equal(2, r(1))
        ' Cut at height 2.5, keeping the front or the back part.
        Dim c = Chain()
        m.CutCurves(False, True, 2.5, c)
        Assert.Equal(2, c.Count)
        Near(c(1).endPoint, p.X, p.Y)
        Assert.Equal(5 * PI / 3, c(1).length, 3)
        c = Chain()
        m.CutCurves(True, False, 2.5, c)
        Assert.Equal(2, c.Count)
        Near(c(0).startPoint, p.X, p.Y)
        Dim arr As MyCurve() = Chain().ToArray()
        m.CutCurves(False, True, 2.5, arr)
        Assert.Null(arr(2))
        Assert.Equal(5 * PI / 3, arr(1).length, 3)
        ' Divide 12 from the start: the chain keeps 10 + 2, the rest (5.854 + 10) is returned.
        c = Chain()
        Dim rest = m.DivideCurves(False, c, 12)
        Assert.Equal(2, c.Count)
        Assert.Equal(12, m.curvesLen(c), 3)
        Assert.Equal(2, rest.Count)
        Assert.Equal(2.5 * PI - 2, rest(0).length, 3)
        ' From the end, 3 back: line 2 is cut at (15,12).
        c = Chain()
        rest = m.DivideCurves(True, c, 3)
        Assert.Single(c)
        Near(c(0).startPoint, 15, 12)
        Near(rest(0).endPoint, 15, 12)
        ' DivideCurves at a point of the arc, front False: the part before it is returned.
        c = Chain()
        rest = m.DivideCurves(False, p, 1, c)
        Assert.Equal(2, rest.Count)
        Assert.Equal(5 * PI / 3, rest(1).length, 3)
        Near(c(0).startPoint, p.X, p.Y)
    End Sub

    <Fact>
    Sub CutExactlyAtAJoint()
        ' Length 10 ends line 1: nothing is split.
        Dim c = Chain()
        Dim rest = m.DivideCurves(False, c, 10)
        Assert.Single(c)
        Assert.Equal(2, rest.Count)
        Assert.Equal(2.5 * PI, rest(0).length, 3)
        ' Height 5 is the joint of the arc and line 2, met from either end; the empty piece is dropped.
        For Each rev In {False, True}
            c = Chain()
            m.CutCurves(rev, True, 5, c)
            Assert.Equal(2, c.Count)
            Assert.Equal(2.5 * PI, c(1).length, 3)
        Next
        c = Chain()
        rest = m.DivideCurves(True, New PointF(15, 5), 1, c)
        Assert.Single(rest)
        Assert.Equal(2, c.Count)
    End Sub

    <Fact>
    Sub MeasureChain()
        ' The arc (10,10) r 5 from -PI/4 to PI/4 holds the circle's rightmost point (15,10); from
        ' PI/2 to PI it does not, and its ends reach only x 10.
        Dim a1 As New MyCurve(New PointF(10, 10), 5, -PI / 4, PI / 4)
        Dim a2 As New MyCurve(New PointF(10, 10), -5, PI / 2, PI)
        Assert.Equal(15, m.XMax(New List(Of MyCurve) From {Ln(0, 0, 12, 0), a1}), 4)
        Assert.Equal(12, m.XMax(New List(Of MyCurve) From {Ln(0, 0, 12, 0), a2}), 4)
        Assert.Equal(10, m.XMax(New List(Of MyCurve) From {a2}), 4)
        Assert.Equal(20 + 2.5 * PI, m.curvesLen(Chain()), 3)
        Assert.Equal(12 + 2.5 * PI, m.curvesLen(New MyCurve() {Ln(0, 0, 12, 0), Nothing, a1}), 3)
    End Sub

    <Fact>
    Sub PointAgainstLine()
        Dim l = Ln(0, 0, 10, 10)
        Assert.True(m.PointAtLine(l, New PointF(5, 6)))
        Assert.False(m.PointAtLine(l, New PointF(5, 4)))
        ' Seen from (0,0), (1,1) lies at PI/4 and (1,-1) at 1.75*PI.
        Assert.True(m.StartPointDirection(Ln(1, 1, 1, -1), New PointF(0, 0)))
        Assert.False(m.StartPointDirection(Ln(1, -1, 1, 1), New PointF(0, 0)))
    End Sub

    <Fact>
    Sub ExportDxf()
        Dim name As String = "zt" & Guid.NewGuid().ToString("N").Substring(0, 8) & "_"
        Dim objs As New List(Of MyCurve) From {Ln(0, 0, 10, 0), Nothing, New MyCurve(New PointF(10, 5), -5, -PI / 2, 0)}
        Dim ok As Boolean
        CloseBoxes(Sub() ok = m.ExportDXF(objs, name))
        Assert.True(ok)
        Assert.Equal(2, objs.Count)
        Dim file As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), name & "0.dxf")
        Dim lines = IO.File.ReadAllLines(file)
        IO.File.Delete(file)
        Assert.Equal({"0", "SECTION", "2", "ENTITIES", "0", "LINE", "8", "0", "10", "0", "20", "0", "11", "10", "21", "0",
                      "0", "ARC", "8", "0", "10", "10", "20", "5", "40", "5", "50", "-90", "51", "0", "0", "ENDSEC", "0", "EOF"}, lines)
        ' A folder that isn't there: False, not a retry for every index.
        Assert.False(m.ExportDXF(objs, name & "/none/x"))
    End Sub
End Class

Friend Class SingleNear
    Implements IEqualityComparer(Of Single)
    Public Overloads Function Equals(a As Single, b As Single) As Boolean Implements IEqualityComparer(Of Single).Equals
        Return Math.Abs(a - b) < 0.0001
    End Function
    Public Overloads Function GetHashCode(a As Single) As Integer Implements IEqualityComparer(Of Single).GetHashCode
        Return 0
    End Function
End Class
