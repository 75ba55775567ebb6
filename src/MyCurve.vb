''' <summary> 曲线：直线（type 1）或圆弧（type 2），角度为弧度 </summary>
Friend Class MyCurve
    Implements IDisposable

    Private Const M As Double = 2 * Math.PI
    ''' <summary> Distance within which a point counts as on the curve. </summary>
    Private Const Tol As Double = 0.001
    ''' <summary> Turn, in radians, within which an angle counts as an arc's end. </summary>
    Private Const Eps As Double = 0.00001
    Private Shared ReadOnly maths As New MyMaths

    ''' <summary> 1=直线，2=圆弧（0=空） </summary>
    Public type As Integer
    Public center As PointF
    ''' <summary>
    ''' Signed: a chain is walked through a positive-radius arc from endPoint to startPoint and
    ''' through a negative one from startPoint to endPoint (a line from startPoint to endPoint).
    ''' </summary>
    Public radius As Single
    Public startAng As Single, endAng As Single
    Private sp, ep As PointF

    ''' <summary> 空曲线 </summary>
    Public Sub New()
    End Sub

    ''' <summary> 直线 </summary>
    Public Sub New(ByVal p1 As PointF, ByVal p2 As PointF)
        type = 1
        sp = p1
        ep = p2
    End Sub

    ''' <summary> 圆弧 </summary>
    Public Sub New(ByVal cc As PointF, ByVal r As Single, ByVal ang1 As Single, ByVal ang2 As Single)
        type = 2
        center = cc
        radius = r
        startAng = ang1
        endAng = ang2
    End Sub

    ''' <summary> An arc's ends follow its center, radius and angles; setting one turns the angle. </summary>
    Public Property startPoint As PointF
        Get
            If type = 2 Then Return ArcPoint(startAng)
            Return sp
        End Get
        Set(ByVal value As PointF)
            If type = 2 Then
                startAng = Math.Atan2(value.Y - center.Y, value.X - center.X)
            Else
                sp = value
            End If
        End Set
    End Property

    Public Property endPoint As PointF
        Get
            If type = 2 Then Return ArcPoint(endAng)
            Return ep
        End Get
        Set(ByVal value As PointF)
            If type = 2 Then
                endAng = Math.Atan2(value.Y - center.Y, value.X - center.X)
            Else
                ep = value
            End If
        End Set
    End Property

    ''' <summary> 长度：直线的长度，圆弧的 |radius| 乘以其圆心角 </summary>
    Public ReadOnly Property length As Single
        Get
            If type = 2 Then Return Math.Abs(radius * Sweep())
            Return Math.Sqrt((ep.X - sp.X) ^ 2 + (ep.Y - sp.Y) ^ 2)
        End Get
    End Property

    ''' <summary> 从始端点到终端点的方向，[0, 2PI)，同 LineLenAndAng </summary>
    Public ReadOnly Property Angle As Single
        Get
            Dim ang As Single
            maths.LineLenAndAng(startPoint, endPoint, ang)
            Return ang
        End Get
    End Property

    ''' <summary>
    ''' Callers store an arc's two angles in either order (ThreePointCircle, Fillet of two arcs
    ''' give the end angle below the start one, or past a full turn), and every fillet is less
    ''' than half a turn, so an arc runs the short way round from startAng to endAng. This is
    ''' its signed turn, in (-PI, PI]: positive counterclockwise.
    ''' </summary>
    Private Function Sweep() As Double
        Dim s As Double = (CDbl(endAng) - startAng) Mod M
        If s > Math.PI Then s -= M
        If s <= -Math.PI Then s += M
        Return s
    End Function

    Private Function ArcPoint(ByVal ang As Double) As PointF
        Dim r As Double = Math.Abs(radius)
        Return New PointF(center.X + r * Math.Cos(ang), center.Y + r * Math.Sin(ang))
    End Function

    ''' <summary> The turn from startAng toward endAng to the direction of angle ang, in [0, 2PI). </summary>
    Private Function Turn(ByVal ang As Double) As Double
        Dim t As Double = ((ang - startAng) * If(Sweep() < 0, -1, 1)) Mod M
        If t < 0 Then t += M
        Return t
    End Function

    Private Function OnArc(ByVal t As Double) As Boolean
        Return t <= Math.Abs(Sweep()) + Eps OrElse t >= M - Eps
    End Function

    ''' <summary> 向行走方向的左边偏置 d（负值往右）：直线平移，圆弧改变半径，可缩为长度0 </summary>
    Public Sub Offset(ByVal d As Single)
        If type = 2 Then
            ' Moving left shrinks the radius where the walk turns counterclockwise (center on
            ' the left), which is where the radius sign and the sweep differ; so the radius
            ' gains d times the sweep's sign (for an arc stored counterclockwise, radius + d).
            ' An arc moved past its center is left with radius 0, length 0.
            Dim r As Single = radius + d * Math.Sign(Sweep())
            If Math.Sign(r) <> Math.Sign(radius) Then r = 0
            radius = r
        Else
            Dim len As Single = length
            If len = 0 Then Return
            Dim dx As Single = -d * (ep.Y - sp.Y) / len
            Dim dy As Single = d * (ep.X - sp.X) / len
            sp = New PointF(sp.X + dx, sp.Y + dy)
            ep = New PointF(ep.X + dx, ep.Y + dy)
        End If
    End Sub

    ''' <summary> 曲线到达高度y（byX=True 时为横坐标x）的点；达不到时为 PointF.Empty </summary>
    Public Function PointOfCurve(ByVal y As Single, ByVal x As Single, ByVal byX As Boolean) As PointF
        Dim v As Single = If(byX, x, y)
        If type = 2 Then
            Dim r As Double = Math.Abs(radius)
            Dim k As Double = (v - If(byX, center.X, center.Y)) / r
            If Math.Abs(k) > 1 + Eps Then Return PointF.Empty
            k = Math.Max(-1, Math.Min(1, k))
            ' The two directions at that height (or x); the one met first in walking order is
            ' taken.
            Dim a1 As Double = If(byX, Math.Acos(k), Math.Asin(k))
            Dim a2 As Double = If(byX, -a1, Math.PI - a1)
            Dim e As Double = Math.Abs(Sweep())
            Dim best As Double = -1, bestWalk As Double
            For Each a In {a1, a2}
                Dim t As Double = Turn(a)
                If OnArc(t) Then
                    If t > e Then t = 0
                    Dim walk As Double = If(radius > 0, e - t, t)
                    If best < 0 OrElse walk < bestWalk Then
                        best = t
                        bestWalk = walk
                    End If
                End If
            Next
            If best < 0 Then Return PointF.Empty
            Return ArcPoint(startAng + If(Sweep() < 0, -best, best))
        Else
            Dim v0 As Single = If(byX, sp.X, sp.Y)
            Dim v1 As Single = If(byX, ep.X, ep.Y)
            If v0 = v1 Then Return If(v = v0, sp, PointF.Empty)
            Dim t As Single = (v - v0) / (v1 - v0)
            If t < 0 OrElse t > 1 Then Return PointF.Empty
            Return New PointF(sp.X + t * (ep.X - sp.X), sp.Y + t * (ep.Y - sp.Y))
        End If
    End Function

    ''' <summary>
    ''' 在p点分割曲线：front=True 保留行走方向p点以前的部分，返回以后的部分；front=False 相反。
    ''' p at an end gives a piece of length 0.
    ''' </summary>
    Public Function DivideCurve(ByVal p As PointF, ByVal front As Boolean) As MyCurve
        If type = 2 Then
            Dim e As Double = Math.Abs(Sweep())
            Dim t As Double = Turn(Math.Atan2(p.Y - center.Y, p.X - center.X))
            ' A point off the arc is taken at the nearer end.
            If t > e Then t = If(t - e < M - t, e, 0)
            Dim a As Single
            If t < Eps Then
                a = startAng
            ElseIf e - t < Eps Then
                a = endAng
            Else
                a = startAng + If(Sweep() < 0, -t, t)
            End If
            ' The start side comes first in walking order through a negative radius.
            If front = (radius < 0) Then
                DivideCurve = New MyCurve(center, radius, a, endAng)
                endAng = a
            Else
                DivideCurve = New MyCurve(center, radius, startAng, a)
                startAng = a
            End If
        Else
            If Math.Abs(p.X - sp.X) + Math.Abs(p.Y - sp.Y) < Tol Then p = sp
            If Math.Abs(p.X - ep.X) + Math.Abs(p.Y - ep.Y) < Tol Then p = ep
            If front Then
                DivideCurve = New MyCurve(p, ep)
                ep = p
            Else
                DivideCurve = New MyCurve(sp, p)
                sp = p
            End If
        End If
    End Function

    ''' <summary>
    ''' 点与曲线的关系：2=在曲线上（inExtent=True 时须在两端之间，否则整条直线或整个圆都算），
    ''' 3=在其直线或圆上但在两端之外，0=在直线行走方向的左边或圆外，1=在右边或圆内。
    ''' </summary>
    Public Function PointPosition(ByVal p As PointF, ByVal inExtent As Boolean) As Integer
        Dim d As Double
        Dim within As Boolean
        If type = 2 Then
            d = Math.Sqrt((p.X - center.X) ^ 2 + (p.Y - center.Y) ^ 2) - Math.Abs(radius)
            within = OnArc(Turn(Math.Atan2(p.Y - center.Y, p.X - center.X)))
        Else
            Dim len As Double = length
            Dim ux As Double = (ep.X - sp.X) / len, uy As Double = (ep.Y - sp.Y) / len
            d = ux * (p.Y - sp.Y) - uy * (p.X - sp.X)
            Dim along As Double = ux * (p.X - sp.X) + uy * (p.Y - sp.Y)
            within = along >= -Tol AndAlso along <= len + Tol
        End If
        If Math.Abs(d) > Tol Then Return If(d > 0, 0, 1)
        If within OrElse Not inExtent Then Return 2
        Return 3
    End Function

    ''' <summary> 曲线不占用资源，Dispose 后仍可使用 </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
