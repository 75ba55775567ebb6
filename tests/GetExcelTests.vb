' GetExcel and DirectAccess 3 and 4 on a book that is not open reach Excel through GetObject.
Public Class GetExcelTests
    ''' <summary>
    ''' X wraps this same App, so App.Workbooks sees every book X opens and Assert.Same can compare
    ''' them.
    ''' </summary>
    Private ReadOnly App As New XL.Application
    Private ReadOnly X As New ZENSATEC.MyExcel(App)
    Private ReadOnly F As String = Path.Combine(NewFolder(), "g.xlsx")

    Public Sub New()
        ' Quit comes first, so no book from an earlier test is open and F can only be reached from
        ' disk.
        App.Quit()
        Using wb As New XLWorkbook
            wb.AddWorksheet("Sheet1").Cell("B3").Value = 42
            wb.CustomProperties.Add("Tag", "abc")
            wb.SaveAs(F)
        End Using
    End Sub

    <Fact> Sub GetExcel_OpensTheFileInTheRunningExcelHidden()
        Dim wb = X.GetExcel(F)
        Assert.Equal(42.0, wb.Worksheets("Sheet1").Range("B3").Value)
        Assert.Same(wb, App.Workbooks("g.xlsx"))
        Assert.False(wb.Windows(1).Visible)
    End Sub

    <Fact> Sub DirectAccess_Modes3And4_OpenTheClosedBookAndCloseIt()
        Assert.Equal(42.0, X.DirectAccess(3, F, "B3", "Sheet1", , 1))
        Assert.Equal("abc", X.DirectAccess(4, F, "Tag", , , 1))
        ' Modes 3 and 4 each open F for the call and close it again, leaving no workbook behind.
        Assert.Equal(0, App.Workbooks.Count)
        ' CloseIt 2 saves the written value before closing.
        X.DirectAccess(3, F, "B3", "Sheet1", 7, 2)
        Assert.Equal(0, App.Workbooks.Count)
        Using wb As New XLWorkbook(F)
            Assert.Equal(7.0, wb.Worksheet("Sheet1").Cell("B3").Value.GetNumber())
        End Using
    End Sub
End Class
