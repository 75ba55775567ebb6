' Stand-in for Visual Basic's GetObject. PLACEHOLDER: declaration only, to be filled.
Public Module GetObjectStandIn
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        Throw New NotImplementedException()
    End Function
End Module
