''' <summary> 几何数学类 </summary>
Public Class MyMaths
    Implements IDisposable

    ''' <summary>
    ''' Protected implementation of Dispose pattern.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
    End Sub

    ''' <summary>
    ''' Dispose entry point: runs the overridable cleanup with disposing = True, then tells the
    ''' garbage collector that no finalizer needs to run. The class keeps no fields, so the base
    ''' overridable has nothing to release.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary> 几位小数点 </summary>
    Public Const DP0 As UShort = 0
    ''' <summary>
    ''' Decimal-place counts passed to Math.Round. DP3 rounds centre distances and running lengths
    ''' throughout this class, so exact equality tests (tangency, reaching a target length) tolerate
    ''' Single rounding noise.
    ''' </summary>
    Public Const DP1 As UShort = 1
    Public Const DP2 As UShort = 2
    Public Const DP3 As UShort = 3
    Public Const DP4 As UShort = 4
    Public Const DP6 As UShort = 6

    ''' <summary>
    ''' 1 inch is 25.4 mm, so a millimetre value divided by this gives inches.
    ''' </summary>
    Public Const mmToinch As Single = 25.4F 'mm to Inch
    ''' <summary>
    ''' Degrees per radian (180/π). ExportDXF multiplies the stored radian arc angles by it because
    ''' DXF ARC angles are written in degrees.
    ''' </summary>
    Public Const DegreeToRad As Single = 57.29578F ' Rad to Degree
    ''' <summary>
    ''' 1 psi is 6.894757 kPa, so a kPa value divided by this gives psi.
    ''' </summary>
    Public Const kPaTopsi As Single = 6.894757F
    ''' <summary>
    ''' 1 lb is 0.453592 kg, so a kilogram value divided by this gives pounds.
    ''' </summary>
    Public Const kgTolbs As Single = 0.453592F


    ''' <summary>
    ''' Returns the central angle, in radians, subtended by the chord p1–p2 on a circle of radius r.
    ''' It uses the law of cosines with two sides r and the chord opposite; a chord equal to r gives
    ''' π/3. A chord longer than 2r pushes the cosine below −1, and Acos returns NaN.
    ''' </summary>
    Friend Function CenterAngle(ByVal p1 As PointF, ByVal p2 As PointF, ByVal r As Single) As Single

        Dim lenR As Single
        lenR = Math.Sqrt((p1.X - p2.X) ^ 2 + (p1.Y - p2.Y) ^ 2)
        Return ArcCos(r, r, lenR)

    End Function

    ''' <summary> 已知三角形三边，求第三边所对的角 </summary>
    Friend Function ArcCos(ByVal slen1 As Single, ByVal slen2 As Single, ByVal slen3 As Single) As Single

        ' Law of cosines solved for the angle opposite slen3: cos C = (a² + b² − c²)/(2ab).
        ' Example: sides 3, 4, 5 give (9 + 16 − 25)/24 = 0, so π/2. The result is in radians. A
        ' zero first or second side divides by zero, and sides that cannot form a triangle give
        ' NaN.
        Return Math.Acos((slen1 * slen1 + slen2 * slen2 - slen3 * slen3) / (2 * slen1 * slen2))

    End Function


    Friend Function ArcSin(ByVal len1 As Single, ByVal len2 As Single, Optional ByVal ang As Single = 0) As Single

        ' With no angle given, returns asin(len1 / (2·len2)); equal lengths give asin(0.5) = π/6.
        ' Otherwise applies the law of sines, sin B = sin A · len1 / len2, with ang as A in
        ' radians. Because zero selects the first form, a real angle of exactly 0 cannot be
        ' passed.
        If ang = 0 Then
            Return Math.Asin(0.5 * len1 / len2) '计算夹角
        Else
            Return Math.Asin(Math.Sin(ang) * len1 / len2) '计算夹角
        End If

    End Function

    ''' <summary> 已知一点和直线的斜率，求直线的一般方程式的系数 </summary>
    Friend Function LineNormalEquation(ByVal p As PointF, ByVal ang As Single) As Single()
        ' Returns {S, D, K} for S·x + D·y + K = 0 through p with direction ang in radians. One 2π
        ' is subtracted, and only when ang ≥ 2π, so the exact tests against the Single values of
        ' π/2, 3π/2, 0 and π recognise vertical and horizontal lines only for ang in [0, 4π). Any
        ' other angle uses the slope form. Example: p = (1, 2), ang = π/4 gives roughly {1, −1,
        ' 1}, i.e. x − y + 1 = 0.
        Const M As Double = 2 * Math.PI
        Dim S, D As Single, K As Single

        If ang >= M Then ang = ang - M
        If ang = CSng(0.5 * Math.PI) OrElse ang = CSng(1.5 * Math.PI) Then
            S = 1 : D = 0 : K = -p.X
        ElseIf ang = 0 OrElse ang = CSng(Math.PI) Then
            S = 0 : D = 1 : K = -p.Y
        Else
            Dim T As Single = Math.Tan(ang)
            S = T : D = -1 : K = p.Y - T * p.X
        End If

        Return {S, D, K}

    End Function

    ''' <summary> 已知两点或两点和到线的距离，求经过两点或与两点连线平行且相距该距离的线的一般方程式的系数 </summary>
    Friend Function LineNormalEquation(ByVal p1 As PointF, ByVal p2 As PointF, Optional ByVal dis As Single = 0) As Single()

        ' Coefficients of A·x + B·y + C = 0. Vertical and horizontal pairs get unit coefficients,
        ' and coincident points take the vertical branch. Otherwise A is the slope and B is −1, so
        ' √(A² + B²) is not 1 and the offset below scales by it.
        Dim A, B, C As Single '返回的值

        '第一种情况
        If p1.X = p2.X Then '第一点与第二点的X坐标相同（垂直线），过这个点的直线的X坐标都相等
            A = 1
            B = 0
            C = -p1.X
        ElseIf p1.Y = p2.Y Then '第一点与第二点的Y坐标相同（水平线），过这个点的直线的Y坐标都相等
            A = 0
            B = 1
            C = -p1.Y
        Else '第二种情况
            Dim slope As Single = (p2.Y - p1.Y) / (p2.X - p1.X)
            A = slope
            B = -1
            C = p1.Y - slope * p1.X
        End If

        ' Moving the line by distance dis changes C by dis·√(A² + B²), which gives the two
        ' candidates c1 and c2. For positive dis the candidate with the larger x-intercept −C/A is
        ' kept (for horizontal lines, the larger y-intercept −C/B); for negative dis the smaller
        ' one is kept. Example: (0,0)–(1,1) with dis = √2 gives A = 1, B = −1, C = 0 and r = 2.
        ' The intercepts are −2 and 2, so C = −2, giving x − y − 2 = 0, which lies √2 to the
        ' right.
        If dis <> 0 Then
            Dim r As Single = Math.Abs(dis * Math.Sqrt(A * A + B * B))
            Dim c1 As Single = C + r
            Dim c2 As Single = C - r
            If dis > 0 Then
                If A = 0 Then
                    If -c1 / B > -c2 / B Then
                        C = c1
                    Else
                        C = c2
                    End If
                Else
                    If -c1 / A > -c2 / A Then
                        C = c1
                    Else
                        C = c2
                    End If
                End If
            Else
                If A = 0 Then
                    If -c1 / B < -c2 / B Then
                        C = c1
                    Else
                        C = c2
                    End If
                Else
                    If -c1 / A < -c2 / A Then
                        C = c1
                    Else
                        C = c2
                    End If
                End If
            End If
        End If

        Return {A, B, C}

    End Function

    ''' <summary> 求两个一般直线方程式的交点 </summary>
    Friend Function LinesIntersection(ByVal obj1 As Single(), ByVal obj2 As Single()) As PointF

        ' Each array is {s, d, k} for s·x + d·y + k = 0, as produced by the LineNormalEquation
        ' overloads; indices 0 to 2 must exist.
        Dim s1 As Single = obj1(0)
        Dim d1 As Single = obj1(1)
        Dim k1 As Single = obj1(2)
        Dim s2 As Single = obj2(0)
        Dim d2 As Single = obj2(1)
        Dim k2 As Single = obj2(2)
        Dim px, py As Single, k As Boolean

        If d1 = 0 Then '直线1平行于Y轴
            If d2 <> 0 Then
                px = -k1 / s1 : py = -(s2 * px + k2) / d2
            Else
                k = True
            End If
        Else
            If d2 <> 0 Then
                Dim piL As Single = (-s1 / d1)
                Dim piR As Single = (-s2 / d2)
                If piL = piR Then k = True
            End If

            If Not k Then
                px = (d2 * k1 - d1 * k2) / (s2 * d1 - s1 * d2) : py = -(s1 * px + k1) / d1
            End If

        End If
        ' Parallel or coincident lines return PointF.Empty, which is (0, 0). Callers cannot tell
        ' it from a real crossing at the origin without a further check, as ThreePointCircle
        ' makes.
        If k Then '两线平行，没有交点
            Return PointF.Empty
        Else
            Return New PointF(px, py)
        End If
    End Function

    ''' <summary> 已知圆心和半径，求与已知直线的交点 </summary>
    Friend Function LineCircleIntersection(ByVal Coefficients() As Single, ByVal cc As PointF, ByVal cr As Single, ByVal clockwise As Boolean) As PointF

        Dim npt As New PointF

        Dim p1, p2 As Single
        p1 = Coefficients(0)
        p2 = Coefficients(1)
        ' Substituting the centre shifts the line into centre-relative coordinates. p3 is its
        ' constant term there, and p4 = |p3| / √(A² + B²) is the distance from the centre to the
        ' line. When p4 exceeds the radius no Return runs, so the caller receives the default
        ' PointF (0, 0).
        Dim p3 As Single = Coefficients(2) + p1 * cc.X + p2 * cc.Y
        cr = Math.Abs(cr)
        Dim p4 As Single = Math.Abs(p3) / Math.Sqrt(p1 * p1 + p2 * p2)
        If p4 <= cr Then
            Dim Z As Single '垂直线与x轴的交角
            Dim ZL As Single '弦高角
            Dim ZT As Single '交点在圆上的角

            ' Z is the direction from the centre to the foot of its perpendicular on the line. For
            ' a horizontal line (A = 0) the foot is straight up or down. npt holds that coordinate
            ' only until the result overwrites it.
            If p1 = 0 Then
                npt.Y = -p3 / p2
                If npt.Y >= 0 Then
                    Z = 0.5 * Math.PI
                Else
                    Z = 1.5 * Math.PI
                End If
            ElseIf p2 = 0 Then
                npt.X = -p3 / p1
                If npt.X >= 0 Then
                    Z = 0 '垂直线在x轴的右边
                Else
                    Z = Math.PI '垂直线在x轴的左边
                End If
            Else
                ' Atan gives the normal's direction only within (−π/2, π/2). a and b record the
                ' signs of the x- and y-intercepts −p3/A and −p3/B as ±1 and ±2, so their sum
                ' names the quadrant of the foot. A sum of 3 (first quadrant) needs nothing, 1
                ' (second) and −3 (third) add π, and −1 (fourth) adds 2π. A line through the
                ' centre (p3 = 0) counts both signs as negative and adds π.
                Z = Math.Atan(p2 / p1)
                Dim a As Single = -p3 / p1
                Dim b As Single = -p3 / p2
                If a > 0 Then
                    a = 1
                Else
                    a = -1
                End If
                If b > 0 Then
                    b = 2
                Else
                    b = -2
                End If
                Dim c As Single = a + b

                Select Case c
                    Case 3
                    Case 1, -3
                        Z += Math.PI
                    Case Else
                        Z += 2 * Math.PI
                End Select
            End If

            ' ZL is half the angle the chord subtends at the centre. The two intersections sit at
            ' Z ± ZL, and clockwise picks the lower one. Example: centre (0,0), radius 2 and line
            ' y = 1 (A = 0, B = 1, C = −1) give p4 = 1, Z = π/2 and ZL = π/3. Counter-clockwise
            ' gives (−√3, 1) and clockwise gives (√3, 1).
            ZL = Math.Acos(p4 / cr) '弦高角

            If Not clockwise Then
                ZT = Z + ZL
            Else
                ZT = Z - ZL
            End If
            npt.X = cc.X + cr * Math.Cos(ZT)
            npt.Y = cc.Y + cr * Math.Sin(ZT)
            Return npt
        End If

    End Function

    ''' <summary> 获取曲线中最大的X值 </summary>
    Friend Function XMax(ByVal objs As List(Of MyCurve)) As Single

        ' Returns the largest X over all curves. maxX starts at 0, so an empty list gives 0 and
        ' the result is never below 0.
        Dim maxX As Single
        Dim rightmostOnArc As Boolean

        For Each c In objs
            rightmostOnArc = False
            ' For an arc (type 2), the circle's rightmost point at angle 0 is tested with
            ' PointPosition, and a result of 2 makes it the candidate. Otherwise, as for every
            ' other curve type, the larger endpoint X is used.
            If c.type = 2 Then
                Dim p As New PointF(c.center.X + Math.Abs(c.radius), c.center.Y)
                If c.PointPosition(p, True) = 2 Then
                    rightmostOnArc = True
                    If p.X > maxX Then maxX = p.X
                End If
            End If
            If Not rightmostOnArc Then
                Dim x As Single = {c.startPoint.X, c.endPoint.X}.Max()
                If x > maxX Then maxX = x
            End If
        Next
        Return maxX

    End Function

    ''' <summary> 已知两圆心坐标和半径，求两圆的交点 </summary>
    Friend Function TwoCircleIntersection(ByVal o1 As PointF, ByVal o2 As PointF,
                                          ByVal r1 As Single, ByVal r2 As Single, ByVal clockwise As Boolean,
                                          Optional ByVal noMsg As Boolean = False) As Object()

        ' A zero radius or a shared centre gives no intersection. noMsg = True suppresses the
        ' message box so callers such as CurvesOffset can test silently. Either failure returns an
        ' empty array, so callers must check Length.
        If r1 = 0 OrElse r2 = 0 OrElse o1 = o2 Then
            If Not noMsg Then MsgBox("半径不能为0或圆心重叠！")
            Return {} '半径不能为0
        End If

        Dim ang1 As Single
        ' The centre distance is rounded to 3 decimals so the equality tests for tangency can
        ' succeed despite Single noise. ang1 receives the direction from o1 to o2 in [0, 2π). The
        ' relation tests run in order, so tangency is found before the strict inequalities.
        Dim lenObjs As Single = Math.Round(LineLenAndAng(o1, o2, ang1), DP3)

        r1 = Math.Abs(r1)
        r2 = Math.Abs(r2)

        Dim sumR As Single = r1 + r2
        Dim difR As Single = Math.Abs(r1 - r2)
        Dim UL As UInt16 '两圆的关系
        If lenObjs = difR Then
            UL = 0 '内切
        ElseIf lenObjs = sumR Then
            UL = 1 '外切
        ElseIf lenObjs > sumR Then
            UL = 3 '相离，无交点
        ElseIf lenObjs < difR Then
            UL = 4 '包含，无交点
        Else
            UL = 2 '相割，二个交点
        End If

        If UL = 3 OrElse UL = 4 Then
            If Not noMsg Then MsgBox("两圆无交点！")
            Return {} '两圆无交点
        End If

        Dim tagAng As Single '圆心到交点的角度
        ' On internal tangency with o1 inside the larger circle about o2, the contact point lies
        ' away from o2, so the direction is reversed. In every other tangent case the contact lies
        ' along o1→o2.
        If UL <= 1 Then
            If UL = 0 AndAlso r1 < r2 Then
                tagAng = Math.PI + ang1
                If tagAng > 2 * Math.PI Then tagAng -= 2 * Math.PI
            Else
                tagAng = ang1
            End If
        Else
            ' For crossing circles, ZT is the angle at o1 between the centre line and the radius
            ' to an intersection, taken from the triangle r1, distance, r2. The two intersections
            ' are at ang1 ± ZT. Example: o1 (0,0), o2 (6,0), r1 = r2 = 5 give ZT = acos(36/60) ≈
            ' 0.927, so (3, 4) counter-clockwise and (3, −4) clockwise.
            Dim ZT As Single = ArcCos(r1, lenObjs, r2)
            If Not clockwise Then
                tagAng = ang1 + ZT
            Else
                tagAng = ang1 - ZT
            End If

        End If
        ' Only angles above 2π are wrapped. The clockwise case can return a negative angle, which
        ' callers such as CurvesOffset remap themselves.
        If tagAng > 2 * Math.PI Then tagAng -= 2 * Math.PI

        Dim tagPoint As New PointF(o1.X + r1 * Math.Cos(tagAng), o1.Y + r1 * Math.Sin(tagAng))

        ' Returns {point on both circles, its angle measured at o1} boxed in an Object array. The
        ' radii's signs play no part, because their absolute values were taken.
        Return {tagPoint, tagAng}

    End Function

    ''' <summary> 线数据写入dxf文件 </summary>
    Friend Function ExportDXF(ByVal objs As List(Of MyCurve), ByVal shortFileName As String) As Boolean

        Dim path1 As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim dxfBase As String = IO.Path.Combine(path1, shortFileName)
        Dim index As UInt16
        ' Removing the Nothing entries changes the caller's list itself, because the List object
        ' is the same one the caller holds even though it is passed ByVal.
        objs.RemoveAll(Function(m As MyCurve) m Is Nothing)
        ' The file is shortFileName plus an index and ".dxf" in the Personal folder, starting
        ' at index 0. An exception while writing a file that is there already, such as one held
        ' open, moves to the next index; any other ends the export with False.
        Do
            Try
                path1 = dxfBase & index & ".dxf"
                Using sw As New System.IO.StreamWriter(path1, False)
                    ' Only an ENTITIES section is written. Each record is a DXF group-code line
                    ' followed by its value line: code 0 starts an entity or section, and code 8
                    ' gives layer 0.
                    With sw
                        .WriteLine(0)
                        .WriteLine("SECTION")
                        .WriteLine(2)
                        .WriteLine("ENTITIES")

                        For Each c In objs

                            ' Type 2 curves become ARC entities: 10/20 hold the centre, 40 the
                            ' radius magnitude, and 50/51 the start and end angles converted from
                            ' radians to degrees. All other curves become LINE entities, with
                            ' 10/20 for the start and 11/21 for the end.
                            If c.type = 2 Then
                                .WriteLine(0)
                                .WriteLine("ARC")
                                .WriteLine(8)
                                .WriteLine(0)
                                .WriteLine(10)
                                .WriteLine(c.center.X)
                                .WriteLine(20)
                                .WriteLine(c.center.Y)
                                .WriteLine(40)
                                .WriteLine(Math.Abs(c.radius))
                                .WriteLine(50)
                                .WriteLine(c.startAng * DegreeToRad)
                                .WriteLine(51)
                                .WriteLine(c.endAng * DegreeToRad)
                            Else
                                .WriteLine(0)
                                .WriteLine("LINE")
                                .WriteLine(8)
                                .WriteLine(0)
                                .WriteLine(10)
                                .WriteLine(c.startPoint.X)
                                .WriteLine(20)
                                .WriteLine(c.startPoint.Y)
                                .WriteLine(11)
                                .WriteLine(c.endPoint.X)
                                .WriteLine(21)
                                .WriteLine(c.endPoint.Y)
                            End If
                        Next

                        .WriteLine(0)
                        .WriteLine("ENDSEC")
                        .WriteLine(0)
                        .WriteLine("EOF")
                    End With

                End Using
                Try
                    ' After a successful write, the file is opened with its associated program. A
                    ' failure there is only shown in a message box, and the export still returns
                    ' True.
                    Process.Start(path1)

                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            Catch ex As Exception
                If Not IO.File.Exists(path1) Then Return False
                index += 1
                Continue Do
            End Try
            ' Leaves the loop after a successful write; the retry path bypasses this with Continue
            ' Do.
            Exit Do
        Loop

        Return True
    End Function

    ''' <summary> 求两点的角度和距离 </summary>
    Friend Function LineLenAndAng(ByVal p1 As PointF, ByVal p2 As PointF, Optional ByRef ang As Single = 0) As Single

        ' Returns the distance p1→p2 and, through ang, the direction from p1 to p2 in [0, 2π).
        ' Equal X is handled first to avoid dividing by zero. Coincident points also land here and
        ' report π/2 with length 0.
        If p1.X = p2.X Then '第一点与第二点的X坐标相同（垂直线），过这个点的直线的X坐标都相等
            If p2.Y < p1.Y Then
                ang = 1.5 * Math.PI
            Else
                ang = 0.5 * Math.PI
            End If
        Else
            ' Atan of the slope lies in (−π/2, π/2). If p2 is to the left, π is added; if p2 is to
            ' the right and the angle is negative, 2π is added. Example: p1 (0,0), p2 (−1,−1)
            ' gives atan(1) = π/4, and since p2 is to the left the result is 5π/4.
            ang = Math.Atan((p1.Y - p2.Y) / (p1.X - p2.X))

            If p2.X < p1.X Then
                ang += Math.PI
            ElseIf ang < 0 Then
                ang += 2 * Math.PI
            End If
        End If

        Return Math.Sqrt((p1.X - p2.X) ^ 2 + (p1.Y - p2.Y) ^ 2) '点距离

    End Function

    ''' <summary> 求两圆的公切线 </summary>
    ''' <param name="action">动作（0=仅计算两圆关系，1=外公切线，2=内公切线）</param>
    Friend Function TwoCCTangent(ByVal action As UInt16, ByVal clockwise As Boolean, ByVal o1 As PointF, ByVal o2 As PointF,
                                  ByVal r1 As Single, ByVal r2 As Single) As Object()

        'o1,o2为圆心，r1,r2为半径，True=CW顺时针，False=CCW逆时针，Action=1:两圆的外公切线,Action=2:两圆的内公切线
        '两圆关系UL:
        '0=两圆内切,
        '1=两圆外切,
        '2=两圆相割,
        '3=两圆相离,
        '4=两圆相包含
        Dim ang1 As Single
        Dim ULS As UInt16

        ' Same guard as TwoCircleIntersection, but the message is always shown; the empty array
        ' signals failure.
        If r1 = 0 OrElse r2 = 0 OrElse o1 = o2 Then
            MsgBox("关键圆弧半径不能为0或圆心重叠！")
            Return {} '半径不能为0
        End If

        r1 = Math.Abs(r1)
        r2 = Math.Abs(r2)

        ' Uses the same 3-decimal rounded distance and the same ordered tests as
        ' TwoCircleIntersection, so both functions classify a given pair of circles alike.
        Dim lenObjs As Single = Math.Round(LineLenAndAng(o1, o2, ang1), DP3) '圆心的距离

        Dim sumR As Single = r1 + r2
        Dim difR As Single = Math.Abs(r1 - r2)
        If lenObjs = difR Then '内切
            ULS = 0
        ElseIf lenObjs = sumR Then '外切
            ULS = 1
        ElseIf lenObjs > sumR Then '相离
            ULS = 3
        ElseIf lenObjs < difR Then '相包含
            ULS = 4
        Else '相割
            ULS = 2
        End If

        Dim msgMsg As String = ""
        ' action 0 returns just {ULS} before any validation message, so callers can query the
        ' relation silently.
        If action = 0 Then Return {ULS} '仅计算圆的关系

        ' Rejected combinations are an external tangent of internally tangent circles, an internal
        ' tangent of crossing circles, and any tangent of nested circles; each shows a message and
        ' returns an empty array. An internal tangent (ULS 0) requested with action 2 is not
        ' rejected and takes the tangent-circle branch.
        If action = 1 AndAlso ULS = 0 Then
            msgMsg = "软件开发者规定在求外公切线时，不允许双圆内切！"

        ElseIf action = 2 AndAlso ULS = 2 Then
            msgMsg = "相割的双圆，不存在内公切线！"

        ElseIf ULS = 4 Then
            msgMsg = "相包含的双圆，不存在公切线！"
        End If

        If msgMsg > "" Then
            MsgBox(msgMsg)
            Return {}
        End If

        Dim zAng As Single '两公共切线与中心线X轴的夹角，即切点的角度
        Dim BT As Single '直角三角形的角

        ' Tangent circles share one contact point, so only the two contact angles are returned
        ' (two elements, no points). For the internal tangent the second angle is turned by −π.
        If ULS < 2 Then
            If ULS = 0 AndAlso r1 < r2 Then
                zAng = Math.PI + ang1
            Else
                zAng = ang1
            End If

            If action = 1 Then
                Return {zAng, zAng}
            Else
                Return {zAng, zAng - Math.PI}
            End If
        Else
            ' BT is the angle between the centre line and the radius to each contact. For an
            ' external tangent both radii are parallel, so BT = acos((r1 − r2)/d). For an internal
            ' tangent the second radius points the opposite way, so BT = acos((r1 + r2)/d) and the
            ' second contact uses π + zAng. Example: o1 (0,0), o2 (10,0), r1 = 3, r2 = 1,
            ' external, counter-clockwise: BT = acos(0.2) ≈ 1.369, giving contacts ≈ (0.6, 2.94)
            ' and (10.2, 0.98).
            If action = 1 Then
                BT = Math.Acos((r1 - r2) / lenObjs)
            Else
                BT = Math.Acos(sumR / lenObjs)
            End If

            If Not clockwise Then
                zAng = ang1 + BT
            Else
                zAng = ang1 - BT
            End If

            Dim tagPoint1 As New PointF
            tagPoint1.X = o1.X + r1 * Math.Cos(zAng)
            tagPoint1.Y = o1.Y + r1 * Math.Sin(zAng)

            Dim tagPoint2 As New PointF
            If action = 1 Then
                tagPoint2.X = o2.X + r2 * Math.Cos(zAng)
                tagPoint2.Y = o2.Y + r2 * Math.Sin(zAng)
            Else
                tagPoint2.X = o2.X + r2 * Math.Cos(Math.PI + zAng)
                tagPoint2.Y = o2.Y + r2 * Math.Sin(Math.PI + zAng)
            End If

            '返回两圆的公切线
            If action = 1 Then
                ' Four elements: the contact angle on circle 1, the contact angle on circle 2, the
                ' contact point on circle 1 and the contact point on circle 2.
                Return {zAng, zAng, tagPoint1, tagPoint2}
            Else
                Return {zAng, zAng - Math.PI, tagPoint1, tagPoint2}
            End If
        End If
    End Function

    ''' <summary> 倒圆角 </summary>
    Friend Function Fillet(ByVal c1 As MyCurve, ByVal c2 As MyCurve, ByVal r3 As Single) As MyCurve

        Dim cc1 As PointF = c1.center
        Dim cc2 As PointF = c2.center
        Dim r1, r2 As Single

        ' The signs of the radii choose the configuration below, so the signed values stay in
        ' getR1 and getR2 while r1 and r2 hold magnitudes.
        Dim getR1 As Single = c1.radius
        r1 = Math.Abs(getR1)
        Dim getR2 As Single = c2.radius
        r2 = Math.Abs(getR2)

        r3 = Math.Abs(r3)
        If r1 = 0 OrElse r2 = 0 OrElse r3 = 0 Then
            MsgBox("三个圆弧半径任意一个都不能为0或圆心重叠！")
            Return Nothing
        End If

        ' The fillet centre must be r1 ± r3 from cc1 and r3 ± r2 from cc2. Each branch below
        ' rewrites r1 and r2 to those distances and sets deasil, the side passed on to
        ' TwoCircleIntersection. Tangent pairs are refused, and len is rounded so that they are
        ' detected.
        Dim len As Single = Math.Round(LineLenAndAng(cc1, cc2), DP3) '圆心的距离
        Dim sumR As Single = r1 + r2
        Dim difR As Single = Math.Abs(r1 - r2)
        Dim msg As String = ""
        Dim deasil As Boolean
        If len = difR Then
            msg = "开发者规定相内切的两圆不允许做它们的内切圆！"
        ElseIf len = sumR Then
            msg = "开发者规定相切的两圆不允许做它们的倒圆！"
        ElseIf len > sumR Then
            ' Separated circles: with a positive second radius, the fillet must enclose circle 2
            ' (r3 > r2) and lie outside circle 1, so the distances are r1 + r3 and r3 − r2.
            If getR2 > 0 Then
                If r3 <= r2 Then
                    msg = "上胎侧第二个圆弧无法内切于倒圆！"
                Else
                    deasil = True
                    r1 += r3
                    r2 = r3 - r2
                End If
            Else
                msg = "下胎侧两个圆弧相离，开发者规定不能做倒圆！"
            End If
        ElseIf len < difR Then
            ' Nested circles: the fillet must sit inside circle 1 and enclose circle 2, so r2 < r3
            ' < r1 and the distances are r1 − r3 and r3 − r2.
            If getR2 > 0 Then
                If r3 <= r2 Then
                    msg = "上胎侧第二个圆弧无法内切于倒圆！"
                ElseIf r3 >= r1 Then
                    msg = "上胎侧倒圆无法内切于第一个圆弧！"
                Else
                    deasil = False
                    r1 -= r3
                    r2 = r3 - r2
                End If
            Else
                msg = "下胎侧两个圆弧为包含关系，开发者规定不能做倒圆！"
            End If
        Else
            ' Crossing circles: with a positive getR2 the fillet lies inside circle 2 (r3 < r2). A
            ' negative getR1 then puts it outside circle 1 (r1 + r3); otherwise it is inside
            ' circle 1 (r1 − r3). A negative getR2 puts the fillet outside circle 2 and inside
            ' circle 1.
            If getR2 > 0 Then
                If r3 >= r2 Then
                    msg = "第二个圆弧无法内切于倒圆！"
                ElseIf len = r1 Then
                    msg = "开发者规定第二个圆弧圆心不准在第一个圆弧上！"
                ElseIf getR1 < 0 Then
                    deasil = False
                    r1 += r3
                    r2 -= r3
                Else
                    deasil = True
                    r1 -= r3
                    r2 -= r3
                End If
            Else
                deasil = False
                r1 -= r3
                r2 += r3
            End If
        End If

        If msg > "" Then
            MsgBox(msg)
            Return Nothing
        End If

        ' Example: cc1 (0,0) with radius 10, cc2 (12,0) with radius 5 and r3 = 1, all positive.
        ' The circles cross, so the centre is 9 from cc1 and 4 from cc2, and the clockwise
        ' intersection is about (8.71, −2.27).
        Dim arr1 = TwoCircleIntersection(cc1, cc2, r1, r2, deasil)

        Dim o3 As PointF
        Dim ang3 As Single
        If arr1.Length > 0 Then
            o3 = arr1(0)
            ang3 = arr1(1)

            ' The contact with circle 1 lies on the line through cc1 and o3. Adding PI
            ' switches the end angle from the side facing away from cc1 to the side facing it.
            ' This is applied when r1 was grown by r3 (the fillet touches circle 1 from outside).
            If r1 > Math.Abs(getR1) Then
                ang3 = ang3 + Math.PI
                If ang3 > 2 * Math.PI Then ang3 -= 2 * Math.PI
            End If

            Dim ang4 As Single
            ' ang4 starts as the direction cc2→o3. That already points from o3 to the contact when
            ' the fillet lies inside circle 2. Otherwise (a negative getR2, or r3 above getR2) the
            ' contact is on the cc2 side of o3, so π is added.
            LineLenAndAng(cc2, o3, ang4)
            If getR2 < 0 OrElse getR2 < r3 Then
                ang4 += Math.PI
                If ang4 > 2 * Math.PI Then ang4 -= 2 * Math.PI
            End If
            arr1 = Nothing
            ' The arc is built with centre o3 and radius r3. Its start angle is at the circle-2
            ' contact and its end angle at the circle-1 contact.
            Return New MyCurve(o3, r3, ang4, ang3)
        Else
            MsgBox("倒圆圆心求解失败！")
            Return Nothing
        End If

    End Function

    ''' <summary> 偏置曲线（ByRef objs As List(Of MyCurve) 或 MyCurve()，ByVal offset As Single） </summary>
    ''' <param name="check">检查偏置后曲线的切线是否重合，并进行调校</param>
    Friend Sub CurvesOffset(ByRef objs As Object, ByVal offset As Single, Optional ByVal check As Boolean = False)

        Dim ang As Single
        Dim count As Integer
        Dim obj_Is_Lst As Boolean
        ' The argument may be a List(Of MyCurve) or a MyCurve array. The runtime type name decides
        ' whether Count or Length is read, and the calls are late bound.
        If InStr(objs.GetType().ToString(), "List") > 0 Then
            obj_Is_Lst = True
            count = objs.Count - 1
        Else
            count = objs.Length - 1
        End If

        For i As Integer = 0 To count
            ' Each curve is offset in place through its own Offset, and curves that shrink to zero
            ' length become Nothing. Arrays keep these Nothing slots; lists drop them just below.
            If objs(i) IsNot Nothing Then
                Dim otg2 As MyCurve = objs(i)
                otg2.Offset(offset)
                If otg2.length = 0 Then objs(i) = Nothing
            End If
        Next

        If obj_Is_Lst Then
            Dim objs2 As List(Of MyCurve) = objs
            objs2.RemoveAll(Function(m As MyCurve) m Is Nothing)
        End If

        ' The check pass walks neighbouring pairs (mp2 before mp1) and closes gaps left by
        ' offsetting, reading objs as a List(Of MyCurve). A positive-radius arc meets its
        ' predecessor at its endPoint and its successor at its startPoint, and a negative one the
        ' other way round, which is why the radius sign selects the end in each case.
        If check Then
            Dim objs2 As List(Of MyCurve) = objs
            Dim mp1 As New MyCurve
            Dim mp2 As New MyCurve
            Dim Arr1() As Object = {}
            For i As Integer = 1 To objs2.Count - 1 Step 1
                mp2 = objs2.Item(i - 1)
                mp1 = objs2.Item(i)
                ' A line followed by any curve: the line's end is moved onto the next curve's
                ' joining point.
                If mp2.type = 1 Then
                    With mp1
                        If .type = 1 Then
                            If mp2.endPoint <> .startPoint Then
                                mp2.endPoint = .startPoint
                            End If

                        ElseIf .radius > 0 Then
                            If mp2.endPoint <> .endPoint Then
                                mp2.endPoint = .endPoint
                            End If
                        Else
                            If mp2.endPoint <> .startPoint Then
                                mp2.endPoint = .startPoint
                            End If
                        End If
                    End With
                ElseIf mp1.type = 1 Then
                    ' An arc followed by a line: the line's start is moved onto the arc's joining
                    ' point. Only lines are edited in these two cases; the arcs are left
                    ' unchanged.
                    With mp2
                        If .radius > 0 Then
                            If .startPoint <> mp1.startPoint Then
                                mp1.startPoint = .startPoint
                            End If

                        Else
                            If .endPoint <> mp1.startPoint Then
                                mp1.startPoint = .endPoint
                            End If
                        End If
                    End With
                Else
                    ' Two arcs: pt1 and ang1 are the joining end of the earlier arc, and pt2 is
                    ' the joining end of the later one.
                    Dim pt1 As PointF
                    Dim ang1 As Single
                    With mp2
                        If .radius > 0 Then
                            pt1 = .startPoint
                            ang1 = .startAng
                        Else
                            pt1 = .endPoint
                            ang1 = .endAng
                        End If
                    End With
                    Dim pt2 As PointF
                    With mp1
                        If .radius > 0 Then
                            pt2 = .endPoint
                        Else
                            pt2 = .startPoint
                        End If
                    End With

                    If pt1 <> pt2 Then
                        Dim Hit As Boolean = False
                        ' When the ends differ, the two offset circles are intersected silently
                        ' (noMsg), clockwise first and then counter-clockwise. Angles above 1.5π
                        ' are shifted by −2π so that ends near 0 compare as small negatives. A
                        ' candidate is accepted when it extends the earlier arc past its joining
                        ' end: below ang1 for a positive radius, above it for a negative one.
                        For n As Integer = 0 To 1
                            Dim clockwise As Boolean
                            If n = 0 Then
                                clockwise = True
                            Else
                                clockwise = False
                            End If
                            Arr1 = TwoCircleIntersection(mp2.center, mp1.center, mp2.radius, mp1.radius, clockwise, True)
                            If Arr1.Length > 0 Then
                                ang = Arr1(1)
                                If ang > 1.5 * Math.PI AndAlso ang <= 2 * Math.PI Then ang -= 2 * Math.PI
                                If mp2.radius > 0 Then
                                    If ang < ang1 Then Hit = True
                                Else
                                    If ang > ang1 Then Hit = True
                                End If
                                If Hit Then Exit For
                            End If
                        Next

                        ' On success, the earlier arc's joining angle becomes the intersection
                        ' angle. The later arc's joining angle becomes the direction from its own
                        ' centre to the same point, so both arcs end exactly at the intersection.
                        If Hit Then
                            With mp2
                                If .radius > 0 Then
                                    .startAng = ang
                                Else
                                    .endAng = ang
                                End If
                            End With

                            With mp1
                                LineLenAndAng(.center, Arr1(0), ang)
                                If ang > 1.5 * Math.PI AndAlso ang <= 2 * Math.PI Then ang -= 2 * Math.PI
                                If .radius > 0 Then
                                    .endAng = ang
                                Else
                                    .startAng = ang
                                End If
                            End With
                        End If
                    End If
                End If
            Next
            Arr1 = Nothing
            mp1.Dispose()
            mp1 = Nothing
            mp2.Dispose()
            mp2 = Nothing
            objs2 = Nothing

        End If

    End Sub

    ''' <summary> 求曲线上的分割点ip，然后从ip点把曲线分裁，objs数据根据ip点所在曲线的索引直接分割 </summary>
    Friend Sub CutCurves(ByVal reverse As Boolean, ByVal front As Boolean, ByVal y As Single, ByRef objs As List(Of MyCurve))
        ' Scans from the first curve (reverse False) or from the last, and asks each curve for its
        ' point at height y. The chain is split at the first curve that has one. A point equal to
        ' (0, 0) counts as no hit, because IsEmpty is used.
        Dim startIndex As Int16, endIndex As Int16, direction As Int16
        Dim N As Int16 = objs.Count - 1

        If Not reverse Then
            startIndex = 0
            endIndex = N
            direction = 1
        Else
            startIndex = N
            endIndex = 0
            direction = -1
        End If

        Dim otg2 As New MyCurve
        For i As Integer = startIndex To endIndex Step direction
            otg2 = objs(i)
            Dim ip As PointF = otg2.PointOfCurve(y, 0, False)
            If Not ip.IsEmpty Then
                ' The List overload of DivideCurves removes the discarded side from objs; the list
                ' of removed curves it returns is not used here.
                DivideCurves(front, ip, i, objs)
                Exit For
            End If
        Next
        otg2.Dispose()
        otg2 = Nothing

    End Sub

    ''' <summary> 求曲线上的分割点ip，然后从ip点把曲线分裁，objs数据根据ip点所在曲线的索引直接分割 </summary>
    Friend Sub CutCurves(ByVal reverse As Boolean, ByVal front As Boolean, ByVal y As Single, ByRef objs() As MyCurve)
        ' Unlike the List overload, this loop does not stop at the first hit: every curve still
        ' present that has a point at height y is divided. Cleared entries become Nothing rather
        ' than being removed, so the indices stay valid and those slots are skipped. With front
        ' True and a forward scan, the first division clears all later slots, so only one cut
        ' happens.
        Dim startIndex As Int16, endIndex As Int16, direction As Int16
        Dim N As Int16 = objs.Length - 1

        If Not reverse Then
            startIndex = 0
            endIndex = N
            direction = 1
        Else
            startIndex = N
            endIndex = 0
            direction = -1
        End If

        Dim otg2 As MyCurve
        For i As Integer = startIndex To endIndex Step direction
            otg2 = objs(i)
            If otg2 IsNot Nothing Then
                Dim ip As PointF = otg2.PointOfCurve(y, 0, False)
                If Not ip.IsEmpty Then DivideCurves(front, ip, i, objs)
            End If
        Next
        If otg2 IsNot Nothing Then
            otg2.Dispose()
            otg2 = Nothing
        End If

    End Sub

    ''' <summary> 分裁曲线并返回被分裁的对象，后段需整理是否被完全分裁 </summary>
    ''' <param name="front">True=删除p点以后的曲线</param>
    ''' <param name="index">曲线索引，用于分割</param>
    Friend Function DivideCurves(ByVal front As Boolean, ByVal p As PointF, ByVal index As Integer, ByRef objs As List(Of MyCurve)) As List(Of MyCurve)
        ' otg collects what is cut away, in chain order. With front False it holds the curves
        ' before index and then the piece DivideCurve returns. With front True it holds that piece
        ' followed by the curves after index.
        Dim otg As New List(Of MyCurve)

        For j As Integer = 0 To index - 1 Step 1
            If Not front Then
                otg.Add(objs(j))
                objs(j) = Nothing
            End If
        Next
        ' The curve at index is divided at p by its own DivideCurve. The returned piece is kept
        ' only when it has length, and the curve left in objs is dropped if nothing of it remains.
        Dim otg2 As MyCurve = objs(index).DivideCurve(p, front)
        If otg2.length > 0 Then otg.Add(otg2)
        otg2.Dispose()
        otg2 = Nothing

        If objs(index).length = 0 Then objs(index) = Nothing
        For j As Integer = index + 1 To objs.Count - 1 Step 1
            If front Then
                otg.Add(objs(j))
                objs(j) = Nothing
            End If
        Next
        ' Cleared slots are removed in one pass at the end, so the indices stay valid while the
        ' loops run.
        objs.RemoveAll(Function(m As MyCurve) m Is Nothing)

        Return otg
    End Function

    ''' <summary> 分裁曲线，后段需整理是否被完全分裁 </summary>
    ''' <param name="front">True=删除p点以后的曲线</param>
    ''' <param name="index">曲线索引，用于分割</param>
    Friend Sub DivideCurves(ByVal front As Boolean, ByVal p As PointF, ByVal index As Integer, ByRef objs() As MyCurve)

        ' Same split as the List overload, but the array keeps its length: cleared curves become
        ' Nothing and nothing is returned, so later code must skip Nothing entries.
        For j As Integer = 0 To index - 1 Step 1
            If Not front Then objs(j) = Nothing
        Next
        objs(index).DivideCurve(p, front)

        If objs(index).length = 0 Then objs(index) = Nothing
        For j As Integer = index + 1 To objs.Length - 1 Step 1
            If front Then objs(j) = Nothing
        Next

    End Sub

    ''' <summary> 从终端点到始端点或始端点到终端点，求曲线上对应y的点坐标 </summary>
    ''' <param name="reverse">True=从终端点到始端点，False=从始端点到终端点</param>
    Friend Function PointOfCurves(ByVal objs As List(Of MyCurve), ByVal y As Single, ByVal reverse As Boolean) As PointF
        ' Returns the first point at height y found while scanning from the start or from the end.
        ' If no curve has one, or the list is empty, the result is PointF.Empty (0, 0).
        Dim startIndex As Integer, endIndex As Integer, direction As Integer 'startIndex=起始索引, endIndex=结束索引, direction=步长
        If Not reverse Then
            startIndex = 0
            endIndex = objs.Count - 1
            direction = 1
        Else
            startIndex = objs.Count - 1
            endIndex = 0
            direction = -1
        End If

        Dim pt As PointF
        For j As Integer = startIndex To endIndex Step direction
            pt = objs(j).PointOfCurve(y, 0, False)
            If Not pt.IsEmpty Then Exit For
        Next

        Return pt
    End Function

    ''' <summary> 返回坐标setPoint点及所在线索引 </summary>
    ''' <param name="reverse">True=从终端点到始端点，False=从始端点到终端点</param>
    Friend Function PointOfCurves(ByVal reverse As Boolean, ByVal objs As List(Of MyCurve), ByVal tagLen As Single) As Object()
        ' Finds the point lying tagLen along the chain, measured from its start or, with reverse,
        ' from its end, and returns {point, index of the curve holding it}. If tagLen exceeds the
        ' total length, the loop ends without a hit and {(0, 0), 0} is returned.
        Dim startIndex As Int16, endIndex As Int16, direction As Int16
        If Not reverse Then
            startIndex = 0
            endIndex = objs.Count - 1
            direction = 1
        Else
            startIndex = objs.Count - 1
            endIndex = 0
            direction = -1
        End If

        Dim otg2 As MyCurve
        Dim tagPoint As PointF
        Dim curLen, len As Single
        Dim Index As Integer
        Dim clockwise As Boolean
        ' curLen is the running length up to and including curve i. The first curve where it
        ' reaches tagLen holds the point, and xLen = len − (curLen − tagLen) is how far into that
        ' curve the point lies.
        For i As Integer = startIndex To endIndex Step direction
            otg2 = objs(i)
            len = otg2.length
            curLen += len
            If curLen >= tagLen Then
                ' For an arc, the flag chooses whether the distance is measured from startAng
                ' (flag set: reverse with a positive radius, or forward with a negative one) or
                ' back from endAng. Example: radius 10, startAng 0, endAng π/2 and xLen 7.708 give
                ' a sweep of 0.7708 rad, so the point is at 0.7708 or at π/2 − 0.7708.
                If otg2.type = 2 Then
                    If reverse Then
                        If otg2.radius > 0 Then clockwise = True
                    Else
                        If otg2.radius < 0 Then clockwise = True
                    End If
                    If curLen = tagLen Then
                        If clockwise Then
                            tagPoint = otg2.endPoint
                        Else
                            tagPoint = otg2.startPoint
                        End If
                    Else
                        Dim xLen As Single = len - (curLen - tagLen)
                        Dim ang As Single = xLen / Math.Abs(otg2.radius)
                        If clockwise Then
                            ang += otg2.startAng
                        Else
                            ang = otg2.endAng - ang
                        End If
                        tagPoint.X = otg2.center.X + Math.Abs(otg2.radius) * Math.Cos(ang)
                        tagPoint.Y = otg2.center.Y + Math.Abs(otg2.radius) * Math.Sin(ang)
                    End If
                Else
                    If curLen = tagLen Then
                        If reverse Then
                            tagPoint = otg2.startPoint
                        Else
                            tagPoint = otg2.endPoint
                        End If
                    Else
                        ' Lines are walked from startPoint along their Angle. In reverse the
                        ' distance is counted from the end, so it is first turned into a distance
                        ' from the start.
                        Dim xLen As Single = len - (curLen - tagLen)
                        If reverse Then xLen = len - xLen
                        tagPoint.X = otg2.startPoint.X + xLen * Math.Cos(otg2.Angle)
                        tagPoint.Y = otg2.startPoint.Y + xLen * Math.Sin(otg2.Angle)
                    End If
                End If
                Index = i
                Exit For
            End If
        Next
        If otg2 IsNot Nothing Then
            otg2.Dispose()
            otg2 = Nothing
        End If

        Return {tagPoint, Index}

    End Function

    ''' <summary> 计算圆弧上点的匹配角度 </summary>
    Friend Function ArcPointAngle(ByVal ac As PointF, ByVal ang1 As Single, ByVal ang2 As Single, ByVal ar As Single, ByVal pY As Single) As Single
        ' Returns the angle on the arc (centre ac, radius ar, range ang1–ang2) whose point has
        ' height pY. ang4 = |asin((pY − ac.Y)/ar)| lies in [0, π/2] and is mapped into the
        ' quadrant that holds the arc range. A result of −1 means the height falls on the wrong
        ' side of the centre for a first- or second-quadrant arc. Example: centre (0,0), ar = 2,
        ' pY = 1 on a second-quadrant arc gives ang4 = π/6 and a result of 5π/6.
        Dim clockwise As Boolean
        Dim tagY As Single = pY - ac.Y
        Dim ang4 As Single = Math.Abs(Math.Asin(tagY / ar))

        If ang1 >= 0 AndAlso ang2 <= CSng(0.5 * Math.PI) Then '第一象限=+
            If tagY >= 0 AndAlso tagY <= ar Then clockwise = True
        ElseIf ang1 >= 0.5 * Math.PI AndAlso ang2 <= CSng(Math.PI) Then '第二象限=-0
            If tagY >= 0 AndAlso tagY <= ar Then clockwise = True
            ang4 = Math.PI - ang4
        ElseIf ang1 >= Math.PI AndAlso ang2 <= CSng(1.5 * Math.PI) Then '第三象限=--
            If tagY >= -ar AndAlso tagY <= 0 Then clockwise = True
            Return Math.PI + ang4
        Else '第四象限=-+
            If tagY >= -ar AndAlso tagY <= 0 Then clockwise = True
            Return 2 * Math.PI - ang4
        End If
        If clockwise Then
            Return ang4
        Else
            Return -1
        End If

    End Function

    ''' <summary> 累加曲线的长度 </summary>
    Friend Function curvesLen(ByVal objs As Object) As Single

        ' Accepts any enumerable of MyCurve, a list or an array, through late binding. Nothing
        ' entries are skipped, and the sum is 0 when none remain.
        Dim len As Single
        For Each otg2 As MyCurve In objs
            If otg2 IsNot Nothing Then len += otg2.length
        Next

        Return len
    End Function

    ''' <summary> 求圆弧的切点坐标及角度 </summary>
    Friend Function PointTangentCircle(ByVal A As PointF, ByVal cc As PointF, ByVal cr As Single, ByVal clockwise As Boolean) As Object()
        ' Finds where a line through A touches the circle (cc, cr). It returns {} when A is inside
        ' the circle and A itself when A lies exactly on it; otherwise it returns the tangent
        ' point and its angle at cc.
        Dim zAng As Single

        cr = Math.Abs(cr)
        Dim lenObjs As Single = LineLenAndAng(cc, A, zAng)
        If lenObjs < cr Then
            Return {} '点在圆内，没有切点

        ElseIf lenObjs = cr Then
            Return {A, zAng} '点在圆上，即为切点

        Else
            ' BT is the angle at the centre between the direction to A and the radius to the
            ' tangent point, from the right triangle with hypotenuse d and side cr; clockwise
            ' takes the other tangent. Example: cc (0,0), cr = 1, A (2,0) give BT = acos(0.5) =
            ' π/3 and the counter-clockwise point (0.5, 0.866). The returned angle is not wrapped
            ' into [0, 2π).
            Dim BT As Single = Math.Acos(cr / lenObjs)
            If clockwise Then BT *= -1
            Dim ZT As Single = zAng + BT
            Dim tagPoint As New PointF
            tagPoint.X = cc.X + cr * Math.Cos(ZT)
            tagPoint.Y = cc.Y + cr * Math.Sin(ZT)

            Return {tagPoint, ZT}
        End If
    End Function

    ''' <summary> 两相连线之间倒圆角，一个大于2Pi的角度当作负角度处理 </summary>
    ''' <param name="cr">已知圆弧半径</param>
    ''' <param name="p0">求角度的轴心</param>
    ''' <param name="p1">求切点的线1</param>
    ''' <param name="p2">求切点的线2</param>
    Friend Function Fillet(ByVal cr As Single, ByVal p0 As PointF, ByVal p1 As PointF, ByVal p2 As PointF) As MyCurve
        Dim ang1 As Single
        Dim ang2 As Single
        Dim ang3 As Single
        Dim ip1 As PointF
        Dim ip2 As PointF
        Dim ip3 As PointF

        cr = Math.Abs(cr)
        ' ang1 and ang2 are the directions of the two edges from the corner p0, swapped below so
        ' that ang1 ≤ ang2.
        Dim lenP0P1 As Single = LineLenAndAng(p0, p1, ang1)
        Dim lenP0P2 As Single = LineLenAndAng(p0, p2, ang2)

        If ang1 > ang2 Then
            Dim c As Single = ang1
            ang1 = ang2
            ang2 = c
        End If

        Dim clockwise As Int16 = 1
        ang3 = Math.Abs(ang2 - ang1)
        ' ang3 is the corner angle. A gap above π means the inside of the corner is the other way
        ' round, so the complement is used and clockwise = −1 turns both the bisector and the sign
        ' of the arc. A straight corner (exactly π) has no fillet.
        If ang3 > CSng(Math.PI) Then
            ang3 = 2 * Math.PI - ang3
            clockwise = -1
        ElseIf ang3 = CSng(Math.PI) Then
            Return Nothing
        End If
        ang3 /= 2
        Dim tagLen As Single
        ' With half-angle θ, the tangent points lie cr / tan θ from the corner. If that reaches
        ' the end of either edge, the fillet does not fit and Nothing is returned. Example: a
        ' right angle with edges along 0 and π/2 and cr = 1 gives θ = π/4 and tangent points about
        ' 1 along each edge.
        tagLen = cr / Math.Tan(ang3)
        If tagLen >= lenP0P1 OrElse tagLen >= lenP0P2 Then
            Return Nothing
        End If
        ip1.X = p0.X + tagLen * Math.Cos(ang1) '相切点1
        ip1.Y = p0.Y + tagLen * Math.Sin(ang1)
        ip2.X = p0.X + tagLen * Math.Cos(ang2)
        ip2.Y = p0.Y + tagLen * Math.Sin(ang2)

        ' The centre lies cr / sin θ along the bisector ang1 + clockwise·θ; in the example that is
        ' √2 along π/4, i.e. p0 + (1, 1). From here on ang2 and ang3 are reused for other values.
        tagLen = cr / Math.Sin(ang3)
        ang2 = ang1 + clockwise * ang3 '取得倒圆的圆心角度
        ip3.X = p0.X + tagLen * Math.Cos(ang2)
        ip3.Y = p0.Y + tagLen * Math.Sin(ang2)

        ' The arc's angles are the directions from the centre to the two tangent points. In the
        ' example these are about π (to ip2) and 3π/2 (to ip1), giving an arc from π to 3π/2 with
        ' radius +1.
        LineLenAndAng(ip3, ip1, ang1)
        LineLenAndAng(ip3, ip2, ang3)
        Dim st, es As Single
        If clockwise = 1 Then
            st = ang3
            es = ang1
        Else
            st = ang1
            es = ang3
        End If

        ' st is kept at or below es. When the sweep still exceeds π and one end is exactly 0, that
        ' end is read as 2π instead.
        If st > es Then st -= 2 * Math.PI
        If Math.Abs(st - es) > Math.PI Then
            If st = 0 Then
                st = 2 * Math.PI
            ElseIf es = 0 Then
                es = 2 * Math.PI
            End If
        End If
        Return New MyCurve(ip3, clockwise * cr, st, es)

    End Function

    ''' <summary> 圆弧与直线之间倒圆角，2Pi的角度当作负角度处理 </summary>
    ''' <param name="line">曲线曲头始点与曲尾终点的直线</param>
    ''' <param name="direction">求取直线往左还是往右移动，-1往左，1往右</param>
    Friend Function Fillet(ByVal c1 As MyCurve, ByRef line As MyCurve, ByVal cr2 As Single, ByVal direction As Int16) As MyCurve
        Dim ang1, an0 As Single
        '第一步，把直线平移半径cr2长度
        Dim p0 As PointF = c1.center
        Dim p1 As PointF = line.startPoint
        Dim p2 As PointF = line.endPoint
        Dim r1 As Single = c1.radius
        cr2 = Math.Abs(cr2)
        Dim A() As Single = LineNormalEquation(p1, p2)
        ' len0 is the distance from the arc centre to the line. For a positive radius, the line
        ' must cut the circle and the fillet must fit between them, or Nothing is returned; a
        ' negative radius skips this test.
        Dim len0 As Single = Math.Abs(A(0) * p0.X + A(1) * p0.Y + A(2)) / Math.Sqrt(A(0) * A(0) + A(1) * A(1))
        If r1 > 0 AndAlso (Math.Abs(r1) < len0 OrElse cr2 > len0) Then
            A = Nothing
            Return Nothing
        End If
        LineLenAndAng(p1, p0, ang1)

        Dim len1 As Single = line.length
        an0 = line.Angle
        Dim clockwise As Boolean
        ' clockwise is set when the direction from the line start to the arc centre is above the
        ' line's Angle, and it is flipped for direction > 0. It selects which intersection below
        ' becomes the fillet centre and on which side of the line the contact lies.
        If ang1 > an0 Then clockwise = True
        If direction > 0 Then clockwise = Not clockwise
        len0 = direction * cr2
        ' The fillet centre is cr2 from the line, so the line is moved by direction·cr2 through
        ' the distance overload of LineNormalEquation. It is also cr2 from the arc, so it lies on
        ' the circle of radius |r1 − cr2| about the arc centre: r1 − cr2 for a positive radius
        ' (inside) and |r1| + cr2 for a negative one (outside).
        A = LineNormalEquation(p1, p2, len0)
        Dim ip1 As PointF = LineCircleIntersection(A, p0, Math.Abs(r1 - cr2), clockwise)
        A = Nothing
        LineLenAndAng(p0, ip1, ang1)
        ' The centre's direction from p0 must lie in the arc's angle range. An angle of 0 is
        ' retried as 2π and one above 1.5π as its negative equivalent; otherwise the fillet misses
        ' the arc and Nothing is returned.
        If ang1 < c1.startAng OrElse ang1 > c1.endAng Then
            If ang1 = 0 Then
                ang1 = 2 * Math.PI
                If ang1 < c1.startAng OrElse ang1 > c1.endAng Then Return Nothing
            ElseIf ang1 > 1.5 * Math.PI Then
                ang1 -= 2 * Math.PI
                If ang1 < c1.startAng OrElse ang1 > c1.endAng Then Return Nothing
            Else
                Return Nothing
            End If
        End If
        ' ang1 becomes the direction from the fillet centre to its contact with the arc: the same
        ' as p0→centre when the fillet is inside, reversed by π when it is outside.
        If r1 < 0 Then
            ang1 += Math.PI
            If ang1 > 2 * Math.PI Then ang1 -= 2 * Math.PI
        End If
        ' an0 becomes the perpendicular to the line pointing from the fillet centre to its contact
        ' ip3 with the line. It is wrapped only when above 2π, so the clockwise case can be
        ' negative.
        If clockwise Then
            an0 = an0 - 0.5 * Math.PI
        Else
            an0 = an0 + 0.5 * Math.PI
            If an0 > 2 * Math.PI Then an0 -= 2 * Math.PI
        End If
        Dim ip3 As New PointF
        ip3.X = ip1.X + cr2 * Math.Cos(an0)
        ip3.Y = ip1.Y + cr2 * Math.Sin(an0)

        ' If the contact lies at or beyond the line's length from its start, the fillet runs off
        ' the line. Otherwise the line, passed ByRef, is trimmed to start at the contact.
        If LineLenAndAng(p1, ip3, 0) >= len1 Then
            MsgBox("倒圆半径太大，超过了直线长度！")
            Return Nothing
        End If
        line.startPoint = ip3

        If an0 > ang1 Then
            Dim s = an0
            an0 = ang1
            ang1 = s
        End If
        ' The angles are sorted ascending, and the arc is returned with centre ip1 and radius
        ' −direction·cr2, whose sign records the side.
        Return New MyCurve(ip1, -direction * cr2, an0, ang1)

    End Function

    ''' <summary> 求两点连线的垂直平分线 </summary>
    Friend Function VerticalBisector(ByVal p1 As PointF, ByVal p2 As PointF) As Single()

        Dim ang As Single
        Dim len As Single

        ' The midpoint is reached by going half the length along the direction p1→p2. The bisector
        ' runs at that direction plus π/2, wrapped into [0, 2π), and is returned as {S, D, K}.
        ' Example: (0,0) and (2,0) give midpoint (1,0) and angle π/2, i.e. {1, 0, −1}, the line x
        ' − 1 = 0. Coincident points return an empty array.
        len = LineLenAndAng(p1, p2, ang)
        If len = 0 Then
            Return {} '两点重叠

        Else
            Dim cc As New PointF
            cc.X = p1.X + 0.5 * len * Math.Cos(ang)
            cc.Y = p1.Y + 0.5 * len * Math.Sin(ang)

            ang += 0.5 * Math.PI
            If ang >= 2 * Math.PI Then ang -= 2 * Math.PI '垂直平分线的角度

            Return LineNormalEquation(cc, ang)
        End If
    End Function

    ''' <summary> 用三点画圆 </summary>
    Friend Function ThreePointCircle(ByVal p0 As PointF, ByVal p1 As PointF, ByVal p2 As PointF, ByVal msg As Boolean) As MyCurve
        Dim cc As PointF
        ' The centre is the crossing of the bisectors of p2–p1 and p1–p0. Collinear points make
        ' the bisectors parallel, which LinesIntersection reports as (0, 0).
        Dim A() As Single = VerticalBisector(p2, p1)
        Dim B() As Single = VerticalBisector(p1, p0)
        If A.Length = 0 OrElse B.Length = 0 Then
            If msg Then MsgBox("此三点无法画圆！")
            '没有线
            A = Nothing
            B = Nothing
            Return Nothing
        Else
            cc = LinesIntersection(A, B)
            ' Parallel bisectors also give (0, 0); it is the center when both bisectors pass through it.
            Dim atOrigin As Boolean = A(2) = 0 AndAlso B(2) = 0
            A = Nothing
            B = Nothing
            If cc.IsEmpty = False OrElse atOrigin Then
                Dim r As Single
                Dim ang1, ang2 As Single

                ' The radius is measured to p2, and the arc runs from the direction of p2 to the
                ' direction of p0 as seen from the centre.
                r = LineLenAndAng(cc, p2, ang1)
                LineLenAndAng(cc, p0, ang2)
                Return New MyCurve(cc, r, ang1, ang2)
            Else
                If msg Then MsgBox("此三点无法画圆！")
                Return Nothing
            End If
        End If
    End Function

    ''' <summary> 从终端点到始端点或始端点到终端点分裁曲线并返回，后段需整理是否被完全分裁 </summary>
    ''' <param name="getLen">长度</param>
    ''' <param name="reverse">True=从终端点到始端点，False=从始端点到终端点</param>
    Friend Function DivideCurves(ByVal reverse As Boolean, ByRef objs As List(Of MyCurve), ByVal getLen As Single) As List(Of MyCurve)
        ' Keeps the first getLen of the chain in objs, measured from the start or, with reverse,
        ' from the end, and returns the rest as new curves in scan order. In reverse mode the
        ' returned list therefore runs from the end backwards. A getLen of 0 or less returns an
        ' empty list and leaves objs unchanged.
        Dim Objs2 As New List(Of MyCurve)
        If getLen <= 0 Then
            Return Objs2
        End If

        Dim startIndex As Int16, endIndex As Int16, direction As Int16
        If Not reverse Then
            startIndex = 0
            endIndex = objs.Count - 1
            direction = 1
        Else
            startIndex = objs.Count - 1
            endIndex = 0
            direction = -1
        End If
        Dim otg2 As MyCurve
        Dim LT, len As Single
        Dim rang As Boolean
        For j As Integer = startIndex To endIndex Step direction
            otg2 = objs(j)
            If otg2 IsNot Nothing Then
                ' Once the cut has been passed, every further curve is copied into the result and
                ' cleared in objs; the cleared slots are removed together at the end.
                If rang Then
                    If otg2.type = 2 Then
                        Objs2.Add(New MyCurve(otg2.center, otg2.radius, otg2.startAng, otg2.endAng)) '必须new下，否则就是共享值，影响另一方的值的
                    Else
                        Objs2.Add(New MyCurve(otg2.startPoint, otg2.endPoint))
                    End If
                    objs(j) = Nothing

                Else
                    len = otg2.length
                    ' The running length is rounded to 3 decimals at each step so that an exact
                    ' hit on a curve boundary is recognised. In that case no curve is split.
                    LT += len
                    LT = Math.Round(LT, DP3)
                    If LT = getLen Then
                        rang = True
                    ElseIf LT > getLen Then
                        rang = True
                        ' LT becomes how far into the current curve the cut lies. Example: lines
                        ' of length 4 and 6 with getLen 7 reach a running length of 10 > 7, so LT
                        ' = 6 − 3 = 3. The second line is cut 3 along, objs keeps 4 + 3, and the
                        ' result holds the last 3.
                        LT = Math.Round(len - (LT - getLen), DP3)
                        Dim clockwise As Boolean
                        ' For arcs, the swept angle is LT / |radius|. The flag picks whether the
                        ' kept part starts at startAng (flag set) or ends at endAng, and the
                        ' result gets the remainder beyond the cut.
                        If otg2.type = 2 Then
                            If reverse Then
                                If otg2.radius > 0 Then clockwise = True
                            Else
                                If otg2.radius < 0 Then clockwise = True
                            End If
                            Dim ang As Single = LT / Math.Abs(otg2.radius)
                            If clockwise Then
                                Objs2.Add(New MyCurve(otg2.center, otg2.radius, otg2.startAng + ang, otg2.endAng))
                                otg2.endAng = otg2.startAng + ang
                            Else
                                Objs2.Add(New MyCurve(otg2.center, otg2.radius, otg2.startAng, otg2.endAng - ang))
                                otg2.startAng = otg2.endAng - ang
                            End If
                        Else
                            ' For lines in reverse, the kept part is measured from the end, so the
                            ' cut point is placed at length − LT from the start. The result takes
                            ' the start side and objs keeps the end side.
                            If reverse Then LT = Math.Round(otg2.length - LT, DP3)
                            Dim pt1 As New PointF
                            pt1.X = otg2.startPoint.X + LT * Math.Cos(otg2.Angle)
                            pt1.Y = otg2.startPoint.Y + LT * Math.Sin(otg2.Angle)
                            If reverse Then
                                Objs2.Add(New MyCurve(otg2.startPoint, pt1))
                                otg2.startPoint = pt1
                            Else
                                Objs2.Add(New MyCurve(pt1, otg2.endPoint))
                                otg2.endPoint = pt1
                            End If
                        End If
                    End If
                End If
            End If
        Next

        objs.RemoveAll(Function(m As MyCurve) m Is Nothing)
        If otg2 IsNot Nothing Then
            otg2.Dispose()
            otg2 = Nothing
        End If

        Return Objs2

    End Function

    ''' <summary> objs:形成角的边缘的曲线，aSide:连接角的边缘的直线，index:第一个大于倒角的曲线的索引，fr:倒角的半径 </summary>
    Friend Function ApexVetexFillet(ByVal objs As List(Of MyCurve), ByRef aSide As MyCurve, ByRef index As UInt16, ByVal fr As Single) As MyCurve

        Dim sp As PointF = aSide.startPoint
        Dim ep As PointF = aSide.endPoint
        Dim otg2 As New MyCurve
        Dim tagFillet As Boolean

        ' Walks objs backward from index and tries, at each curve, a fillet between aSide and that
        ' curve. The radius starts at fr and drops by 1 per attempt to about half of fr. The first
        ' curve that takes a fillet is written back to index.
        For i As Integer = index To 0 Step -1
            Dim mp1 As MyCurve = objs(i)
            If mp1.type = 1 Then
                '直边为基础（端面做弧，侧面直边，顶点作直线）
                For j As Integer = 0 To 0.5 * fr Step 1
                    ' A line is filleted as a corner at aSide's start, with edges toward the
                    ' line's startPoint and aSide's endPoint, using the two-ray Fillet.
                    otg2 = Fillet(fr - j, sp, mp1.startPoint, ep)
                    If otg2 IsNot Nothing Then Exit For
                Next

            Else
                '圆弧为基础（端面做弧，侧面是圆弧，顶点作直线）
                Dim otg3 As New MyCurve(mp1.center, -mp1.radius, mp1.startAng, mp1.endAng) 'fillet函数是反逆时针的，所以要改变圆弧方向
                For j As Integer = 0 To 0.5 * fr Step 1
                    ' The arc overload may trim aSide's start through its ByRef parameter while
                    ' the radii are being tried.
                    otg2 = Fillet(otg3, aSide, fr - j, 1)
                    If otg2 IsNot Nothing Then Exit For
                Next
                otg3.Dispose()
                otg3 = Nothing
            End If

            If otg2 IsNot Nothing Then
                index = i
                Exit For
            End If
            mp1 = Nothing
        Next

        '倒圆过线交点，不过的返回异常
        If tagFillet Then
            Return Nothing

        ElseIf otg2 Is Nothing Then
            '尖端圆点不过线，创建一个V角
            Dim pt As PointF
            ' If no fillet fits, index is unchanged and the corner point of objs(index) (a line's
            ' start, an arc's end) is tried instead. When aSide.PointPosition reports 0 for it,
            ' PointLineFillet makes a clockwise arc of radius 5 through it.
            With objs(index)
                If .type = 1 Then
                    pt = .startPoint
                Else
                    pt = .endPoint
                End If
            End With
            If aSide.PointPosition(pt, False) = 0 Then otg2 = PointLineFillet(aSide, pt, 5, True, 1)
        End If

        If otg2 IsNot Nothing Then
            ' aSide is trimmed to start where the returned arc ends.
            aSide.startPoint = otg2.endPoint
        End If

        Return otg2
    End Function

    ''' <summary> 求点在线的上下关系 </summary>
    Friend Function PointAtLine(ByVal line As MyCurve, ByVal p As PointF) As Boolean
        ' Drops a vertical line through p onto the line from line.startPoint to line.endPoint and
        ' returns True when p is on or above the crossing. Example: line (0,0)–(2,2) and p (1,3)
        ' give the crossing (1,1), so the result is True. A vertical line gives no crossing, and p
        ' is then compared with y = 0.
        Dim A() As Single = LineNormalEquation(line.startPoint, line.endPoint)
        Dim B() As Single = {1, 0, -p.X} '一个线过目标点垂直于x轴的线
        Dim pt As PointF = LinesIntersection(B, A) 'pt=两线的交点

        If p.Y >= pt.Y Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary> 求点到始端点的角度和点到终端点的角度，再比较鉴定始端点与终端点的位置关系 </summary>
    Friend Function StartPointDirection(ByVal line As MyCurve, ByVal p As PointF) As Boolean

        ' Compares the directions, in [0, 2π), from p to the line's start and to its end, and
        ' returns True when the start's direction is not larger. Example: p (0,0), start (1,0) at
        ' 0 and end (0,1) at π/2 give True.
        Dim ang3 As Single
        LineLenAndAng(p, line.startPoint, ang3)
        Dim ang4 As Single
        LineLenAndAng(p, line.endPoint, ang4)

        If ang3 <= ang4 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary> 从线的始端点到终端点的方向倒圆角，2Pi的角度当作负角度处理 </summary>
    ''' <param name="p">倒圆所过的点</param>
    ''' <param name="direction">求取直线往左还是往右移动，-1往左，1往右</param>
    ''' <param name="line">曲线曲头始点与曲尾终点的直线</param>
    ''' <param name="clockwise">True=返回顺时针方向的圆弧</param>
    Friend Function PointLineFillet(ByRef line As MyCurve, ByVal p As PointF, ByVal fr As Single, ByVal clockwise As Boolean, ByVal direction As Integer) As MyCurve
        Dim ang1 As Single
        ' The fillet centre must be fr from the line and fr from p. It is therefore the
        ' intersection of the line moved by direction·fr with the circle of radius fr about p, and
        ' clockwise chooses between the two intersections.
        Dim A() As Single = LineNormalEquation(line.startPoint, line.endPoint, direction * fr)
        Dim ip2 As PointF = LineCircleIntersection(A, p, fr, clockwise)
        ' ang1 is the direction from the centre to p. ang3 is the perpendicular from the centre to
        ' the line; it locates the contact point, where the line, passed ByRef, now starts.
        LineLenAndAng(ip2, p, ang1)
        Dim ang3 As Single = line.Angle - direction * 0.5 * Math.PI
        If ang3 > 2 * Math.PI Then ang3 -= 2 * Math.PI
        line.startPoint = New PointF(ip2.X + fr * Math.Cos(ang3), ip2.Y + fr * Math.Sin(ang3))
        ' The angles are sorted ascending, and a clockwise arc is marked by a negative radius.
        If ang1 > ang3 Then
            Dim h As Single = ang1
            ang1 = ang3
            ang3 = h
        End If
        If clockwise Then fr *= -1

        Return New MyCurve(ip2, fr, ang1, ang3)
    End Function

End Class
