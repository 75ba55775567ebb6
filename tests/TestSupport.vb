' The stand-ins keep one Excel and one registry for the whole process, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestSupport
    ''' <summary>Runs an action that may show modal boxes and closes each box it shows; returns their titles.
    ''' A file name given is typed into a file dialog before OK.</summary>
    Function CloseBoxes(action As Action, Optional answer As DialogResult = DialogResult.Cancel, Optional fileName As String = Nothing) As List(Of String)
        Dim titles As New List(Of String), done As Boolean
        Dim closer As New Thread(Sub()
                                     Dim until As Date = Now.AddSeconds(60)
                                     Do While Not done And Now < until
                                         Thread.Sleep(200)
                                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                             Try
                                                 f.Invoke(Sub()
                                                              titles.Add(f.Text)
                                                              ' Mono's file dialogs take a choice only through their OK button
                                                              ' (closing the form cancels them), so OK presses the accept button.
                                                              If answer = DialogResult.OK AndAlso f.AcceptButton IsNot Nothing Then
                                                                  If fileName IsNot Nothing Then f.Controls.OfType(Of ComboBox).ToList().ForEach(Sub(c) c.Text = fileName)
                                                                  f.AcceptButton.PerformClick()
                                                              Else
                                                                  f.DialogResult = answer
                                                                  f.Close()
                                                              End If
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

    ''' <summary>Runs a call that shows a message box only on a fault; fails on a box rather than waiting.</summary>
    Function NoBox(f As Func(Of Object)) As Object
        Dim result As Object = Nothing
        Assert.Empty(CloseBoxes(Sub() result = f()))
        Return result
    End Function

    ''' <summary>A new empty folder under the temporary folder.</summary>
    Function NewFolder() As String
        Dim p As String = Path.Combine(Path.GetTempPath(), "zt" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(p)
        Return p
    End Function
End Module
