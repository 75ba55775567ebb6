' Stand-in for System.Management (WMI). PLACEHOLDER: declarations only, to be filled.
Public Class ManagementObjectSearcher
    Implements IDisposable
    Public Sub New(queryString As String)
    End Sub
    Public Function [Get]() As ManagementObjectCollection
        Throw New NotImplementedException()
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
Public Class ManagementObject
    Default Public ReadOnly Property Item(propertyName As String) As Object
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
