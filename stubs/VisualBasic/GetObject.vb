' Stand-in for Visual Basic's GetObject, which fails here for monikers and running classes.
' "winmgmts:" gives a WMI service that answers from the System.Management stand-in; a class with
' no path gives the running instance (for Excel, what CreateObject gives: every Application sees
' the one Excel's workbooks); a file path opens that workbook in Excel and gives the Workbook.

Public Module GetObjectStandIn
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If PathName = "" Then Return CreateObject([Class])
        If PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return New SWbemServices
        Return New Microsoft.Office.Interop.Excel.Application().Workbooks.Open(PathName)
    End Function
End Module

Public Class SWbemServices
    Public Function ExecQuery(strQuery As String) As SWbemObjectSet
        Using searcher As New ManagementObjectSearcher(strQuery)
            Return New SWbemObjectSet(searcher.Get())
        End Using
    End Function
End Class

''' <summary>Query rows, also reached by their path "Class.Key='value'".</summary>
Public Class SWbemObjectSet
    Inherits List(Of ManagementObject)
    Public Sub New(rows As IEnumerable(Of ManagementObject))
        MyBase.New(rows)
    End Sub
    Default Public Overloads ReadOnly Property Item(objectPath As String) As ManagementObject
        Get
            Dim m = Regex.Match(objectPath, "^(\w+)\.(\w+)='((?:[^'\\]|\\.)*)'$")
            Dim key = Regex.Replace(m.Groups(3).Value, "\\(.)", "$1")
            Return Me.First(Function(r) r.GetType().Name.Equals(m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(CStr(r(m.Groups(2).Value)), key, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
End Class
