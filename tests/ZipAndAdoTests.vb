''' <summary>
''' Tests ZENSATEC.MyExcel's DirectAccess and UnZip against files built on disk during each test,
''' with a new MyExcel over a new Excel Application per test. NewBook writes a two-sheet workbook
''' with ClosedXML and returns its path. The cell tests and the custom property test read or write
''' that workbook through DirectAccess. The cell test then reopens it to check what was stored. The
''' UnZip test builds its own archive with ZipFile, and every call's result passes through NoBox
''' before it is asserted.
''' </summary>
Public Class ZipAndAdoTests
    Private Shared Function NewExcel() As ZENSATEC.MyExcel
        Return New ZENSATEC.MyExcel(New Microsoft.Office.Interop.Excel.Application)
    End Function

    ' S1: B2 5, C2 "a", B3 7; S2: A1 "x"; the custom property Tag = "abc".
    Private Shared Function NewBook() As String
        Dim f As String = Path.Combine(NewFolder(), "t.xlsx")
        Using wb As New XLWorkbook()
            Dim ws = wb.AddWorksheet("S1")
            ws.Cell("B2").Value = 5 : ws.Cell("C2").Value = "a" : ws.Cell("B3").Value = 7
            wb.AddWorksheet("S2").Cell("A1").Value = "x"
            wb.CustomProperties.Add("Tag", "abc")
            wb.SaveAs(f)
        End Using
        Return f
    End Function

    <Fact>
    Sub DirectAccess_ReadsAndWritesCellsThroughAdo()
        Dim f As String = NewBook(), x = NewExcel()
        Assert.Equal(5.0, NoBox(Function() x.DirectAccess(1, f, "$B$2", "S1")))
        ' A range gives a (column, row) array, an empty cell DBNull; no address, the used range.
        Dim range As Object(,) = NoBox(Function() x.DirectAccess(1, f, "B2:C3", "S1"))
        ' The first index is the column: column B holds 5 and 7, and column C holds "a" and the
        ' empty C3.
        Assert.Equal(New Object(,) {{5.0, 7.0}, {"a", DBNull.Value}}, range)
        ' The used range of S1 is B2:C3, since only those cells are filled.
        Assert.Equal(range, NoBox(Function() x.DirectAccess(1, f, Nothing, "S1")))
        ' Addresses and sheets pair up by position: B2 on S1 gives 5, and A1 on S2 gives "x".
        Assert.Equal(New Object() {5.0, "x"}, NoBox(Function() x.DirectAccess(1, f, {"B2", "A1"}, {"S1", "S2"})))
        ' A number written into a text cell goes in as text.
        NoBox(Function() x.DirectAccess(1, f, "C2", "S1", 9))
        Using wb As New XLWorkbook(f)
            ' GetText succeeds only on a text cell, so "9" shows the text was kept.
            Assert.Equal("9", wb.Worksheet("S1").Cell("C2").Value.GetText())
        End Using
    End Sub

    <Fact>
    Sub UnZip_AllOrOneFile()
        Dim d As String = NewFolder(), zip As String = Path.Combine(d, "z.zip")
        Using a = ZipFile.Open(zip, ZipArchiveMode.Create)
            For Each n In {"a.txt", "sub/b.txt"}
                ' The forward slash puts b.txt in a sub folder when the archive is extracted.
                Using w As New StreamWriter(a.CreateEntry(n).Open())
                    w.Write(n)
                End Using
            Next
        End Using
        Dim x = NewExcel(), all As String = Path.Combine(d, "all"), one As String = Path.Combine(d, "one")
        Assert.Equal(2, NoBox(Function() x.UnZip(zip, all)))
        Assert.Equal("sub/b.txt", File.ReadAllText(Path.Combine(all, "sub", "b.txt")))
        ' The top level holds a.txt and the folder sub.
        Assert.Equal(2, Directory.GetFileSystemEntries(all).Length)
        ' One file lands straight in the folder, without the archive's subfolder.
        Assert.Equal(2, NoBox(Function() x.UnZip(zip, one, "sub\b.txt")))
        Assert.Equal({Path.Combine(one, "b.txt")}, Directory.GetFileSystemEntries(one))
        ' A missing archive gives 0 rather than an exception.
        Assert.Equal(0, NoBox(Function() x.UnZip(zip & ".none", one)))
    End Sub

    <Fact>
    Sub DirectAccess_ReadsACustomPropertyFromTheZip()
        Dim f As String = NewBook(), x = NewExcel()
        ' The temp folder is named after the machine and sits beside the workbook.
        Dim tmp As String = Path.Combine(Path.GetDirectoryName(f), Environment.MachineName)
        Assert.Equal("abc", NoBox(Function() x.DirectAccess(5, f, "Tag")))
        ' Reading leaves the folder in place but empty.
        Assert.Equal(0, Directory.GetFileSystemEntries(tmp).Length)
        ' CloseIt 1 removes the whole folder.
        Assert.Null(NoBox(Function() x.DirectAccess(5, f, "None", , , 1)))
        Assert.False(Directory.Exists(tmp))
    End Sub
End Class
