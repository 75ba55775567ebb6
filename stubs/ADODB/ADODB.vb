' Stand-in for ADO (the COM library ADODB). PLACEHOLDER: declarations only, to be filled.
Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum
Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum
Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockPessimistic = 2
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum
Public Class Connection
    Public Property Provider As String
    Public Property ConnectionString As String
    Public Property State As Integer
    Public Sub Open()
        Throw New NotImplementedException()
    End Sub
    Public Sub Close()
    End Sub
End Class
Public Class Recordset
    Public Property State As Integer
    Public Sub Open(Source As Object, ActiveConnection As Object, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
        Throw New NotImplementedException()
    End Sub
    Public Function GetRows() As Object
        Throw New NotImplementedException()
    End Function
    Public Function Fields(i As Object) As Object
        Throw New NotImplementedException()
    End Function
    Public Sub Update()
    End Sub
    Public Sub Close()
    End Sub
End Class
