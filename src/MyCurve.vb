' PLACEHOLDER: declarations only, to be filled.
Friend Class MyCurve
    Implements IDisposable
    Public type As Integer
    Public startPoint As PointF, endPoint As PointF, center As PointF
    Public radius As Single, startAng As Single, endAng As Single
    Public Sub New()
    End Sub
    Public Sub New(p1 As PointF, p2 As PointF)
    End Sub
    Public Sub New(c As PointF, r As Single, a1 As Single, a2 As Single)
    End Sub
    Public ReadOnly Property length As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property Angle As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public Sub Offset(d As Single)
        Throw New NotImplementedException()
    End Sub
    Public Function PointOfCurve(y As Single, x As Single, b As Boolean) As PointF
        Throw New NotImplementedException()
    End Function
    Public Function DivideCurve(p As PointF, front As Boolean) As MyCurve
        Throw New NotImplementedException()
    End Function
    Public Function PointPosition(p As PointF, b As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
