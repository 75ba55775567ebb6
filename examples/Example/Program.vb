' Example: each argument with a digit is read as a tyre size, any other as Chinese text.
Module Program
    Sub Main(args As String())
        Dim normal As New ZENSATEC.MyNormal
        For Each arg As String In args
            If arg Like "*#*" Then
                Console.WriteLine(arg & ": rim " & normal.TyreDin(arg) & " in")
            Else
                Console.WriteLine(arg & ": " & normal.PinYin(arg, " ", 4) & " (" & normal.PinYin(arg, " ", 2, True) & ")")
            End If
        Next
    End Sub
End Module
