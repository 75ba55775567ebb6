Imports System.Threading
Imports System.Windows.Forms

' The stand-ins keep one Excel and one registry for the whole process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport
    ''' <summary>Runs an action that may show modal boxes and closes each box it shows; returns their titles.</summary>
    Function CloseBoxes(action As Action, Optional answer As DialogResult = DialogResult.Cancel) As List(Of String)
        Dim titles As New List(Of String), done As Boolean
        Dim closer As New Thread(Sub()
                                     Dim until As Date = Now.AddSeconds(60)
                                     Do While Not done And Now < until
                                         Thread.Sleep(200)
                                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                             Try
                                                 f.Invoke(Sub()
                                                              titles.Add(f.Text)
                                                              f.DialogResult = answer
                                                              f.Close()
                                                          End Sub)
                                             Catch
                                             End Try
                                         Next
                                     Loop
                                 End Sub)
        closer.IsBackground = True
        closer.Start()
        Try
            action()
        Finally
            done = True
            closer.Join()
        End Try
        Return titles
    End Function

    ''' <summary>A new empty folder under the temporary folder.</summary>
    Function NewFolder() As String
        Dim p As String = Path.Combine(Path.GetTempPath(), "zt" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(p)
        Return p
    End Function
End Module
