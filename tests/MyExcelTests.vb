' MyExcel's jobs on the Excel stand-in. Each test starts a fresh Excel (Quit closes every workbook).
Public Class MyExcelTests
    ''' <summary>
    ''' X is built on this same Application, so App sees every book X opens or closes.
    ''' </summary>
    Private ReadOnly App As XL.Application = CType(CreateObject("Excel.Application"), XL.Application)
    Private ReadOnly X As New ZENSATEC.MyExcel(App)
    Private ReadOnly Dir As String = NewFolder()

    Public Sub New()
        App.Quit()
    End Sub

    ''' <summary>An .xlsx file with one sheet, Sheet1, holding the given address/value pairs.</summary>
    Private Function MakeFile(name As String, ParamArray cells() As Object) As String
        ' cells alternates address and value and needs an even length; each pass of the loop reads
        ' one pair.
        Dim f = Path.Combine(Dir, name)
        Using wb As New XLWorkbook
            Dim ws = wb.AddWorksheet("Sheet1")
            For i = 0 To cells.Length - 1 Step 2
                ' Numbers stay numbers, so reads through App return Double, such as 42.0.
                ws.Cell(CStr(cells(i))).Value = XLCellValue.FromObject(cells(i + 1))
            Next
            wb.SaveAs(f)
        End Using
        Return f
    End Function
    Private Function Sheet1(Optional wb As XL.Workbook = Nothing) As XL.Worksheet
        ' Without wb, each call adds a new book.
        If wb Is Nothing Then wb = App.Workbooks.Add()
        Return wb.Worksheets(1)
    End Function
    Private Function Picture(name As String, w As Integer, h As Integer) As String
        Dim f = Path.Combine(Dir, name)
        Using b As New Bitmap(w, h)
            b.Save(f, Imaging.ImageFormat.Bmp)
        End Using
        Return f
    End Function

    <Fact> Sub CheckBk_FindsIdBySheetAndByName()
        Dim wb = App.Workbooks.Open(MakeFile("a.xlsx", "B2", "ID-123-X"))
        wb.Names.Add("Tag", "=Sheet1!$B$2")
        ' 123 lies inside B2's text ID-123-X, so a partial match gives True.
        Assert.True(X.CheckBk(0, "a.xlsx", "123", "B2", "Sheet1"))
        ' A leading ! makes the argument a defined name, so no sheet is passed.
        Assert.True(X.CheckBk(0, "a.xlsx", "123", "!Tag"))
        Assert.False(X.CheckBk(0, "a.xlsx", "999", "!Tag"))
    End Sub

    <Fact> Sub CheckSheet_TrueOnlyForExistingSheet()
        Dim wb = App.Workbooks.Add()
        Assert.True(X.CheckSheet("Sheet1", wb))
        Assert.False(X.CheckSheet("Nope", wb))
    End Sub

    <Fact> Sub CloseBook_ClosesPlainlyOrUnsavedWhenSaveAsIsCancelled()
        Dim f = MakeFile("c.xlsx", "A1", 1)
        App.Workbooks.Open(f)
        X.CloseBook("c.xlsx")
        Assert.Equal(0, App.Workbooks.Count)
        Sheet1(App.Workbooks.Open(f)).Range("A1").Value = 2
        ' The Save As dialog closes without a file, so the book closes unsaved and A1 still reads
        ' 1 on reopening.
        CloseBoxes(Sub() X.CloseBook("c.xlsx", True))
        Assert.Equal(0, App.Workbooks.Count)
        Dim sh = Sheet1(App.Workbooks.Open(f))
        Assert.Equal(1.0, sh.Range("A1").Value)
        ' Save As B/new.xlsx: the book is written there and closed.
        sh.Range("A1").Value = 4 : sh.Range("A2").Value = "=A1*2"
        Dim nf = Path.Combine(Directory.CreateDirectory(Path.Combine(Dir, "B")).FullName, "new.xlsx")
        ' This time the dialog answers OK with nf as the file name.
        CloseBoxes(Sub() X.CloseBook("c.xlsx", True), DialogResult.OK, nf)
        Assert.Equal(0, App.Workbooks.Count)
        sh = Sheet1(App.Workbooks.Open(nf))
        Assert.Equal(4.0, sh.Range("A1").Value) : Assert.True(sh.Range("A2").HasFormula)
    End Sub

    <Fact> Sub CopyCell_TrimsTextToFirstCellAndCopiesColours()
        Dim sh = Sheet1()
        sh.Range("A1").Value = "  abc "
        sh.Range("A1").Font.ColorIndex = 3 : sh.Range("A1").Interior.ColorIndex = 6
        ' With True, only C1 gets the trimmed text, but both C1 and D1 take A1's font and fill
        ' colours.
        X.CopyCell(sh.Range("C1:D1"), sh.Range("A1"), True)
        Assert.Equal("abc", sh.Range("C1").Value)
        Assert.Null(sh.Range("D1").Value)
        Assert.Equal(3, sh.Range("C1:D1").Font.ColorIndex)
        Assert.Equal(6, sh.Range("C1:D1").Interior.ColorIndex)
        sh.Range("A2").Value = 12.5
        X.CopyCell(sh.Range("C2"), sh.Range("A2"))
        Assert.Equal(12.5, sh.Range("C2").Value)
    End Sub

    <Fact> Sub CopyRng_WorkedExampleAndClearEnd()
        Dim wb = App.Workbooks.Add(), s = Sheet1(wb), t = wb.Worksheets.Add()
        For r = 1 To 8
            s.Range("A" & r & ":C" & r).Value = r
        Next
        t.Range("F20").Value = "old"
        ' Worked example: rows 1 to 8 hold their row number and rows 9 and 10 are empty; row 1 is
        ' left out and the empty rows are dropped, so rows 2 to 8 fill E5:G11.
        Dim res = X.CopyRng(s.Range("A1:C10"), t.Range("E5"), , True)
        Assert.Equal("$E$5:$G$11", res.Address)
        Assert.Equal(2.0, t.Range("E5").Value) : Assert.Equal(8.0, t.Range("G11").Value)
        Assert.Null(t.Range("F20").Value)   ' ClearCol cleared the whole target columns
        ' With column 2 of t as the target, all 8 rows go to B1:D8. E8 keeps 5 from the first
        ' copy, while E9, outside B:D, is emptied.
        Assert.Equal(8L, X.CopyRng(s.Range("A1:C10"), 2, t, ClearEnd:=1, reType:=1))
        Assert.Equal(1.0, t.Range("B1").Value) : Assert.Equal(8.0, t.Range("D8").Value)
        Assert.Equal(5.0, t.Range("E8").Value) : Assert.Null(t.Range("E9").Value)   ' rows 9:11 cleared
        ' ClearEnd 2 clears the target columns below the copy, down to their last filled row.
        t.Range("E5:G15").Value = "old" : t.Range("H15").Value = "keep"
        X.CopyRng(s.Range("A1:C10"), t.Range("E5"), , True, False, 2)
        Assert.Equal(8.0, t.Range("G11").Value) : Assert.Null(t.Range("G15").Value) : Assert.Equal("keep", t.Range("H15").Value)
    End Sub

    <Fact> Sub CopyShape_ReplacesShapeOnOtherSheetInsideMergeArea()
        Dim wb = App.Workbooks.Add(), s = Sheet1(wb), t = wb.Worksheets.Add()
        Dim bmp = Picture("p.bmp", 40, 20)
        s.Shapes.AddPicture(bmp, 0, 1, 0, 0, 30, 30).Name = "Logo"
        t.Shapes.AddPicture(bmp, 0, 1, 300, 300, 10, 10).Name = "Logo"
        t.Range("B2:C5").Merge()
        ' B2:C5 starts 15 points down and is 60 high, so top 16 and height 58 leave one point on
        ' each side, as 49 and 94 do across; the size follows the area, not the source's 30 by 30.
        X.CopyShape(s, "Logo", t.Range("B2"))
        ' The old Logo on t is replaced, not kept beside the copy.
        Assert.Equal(1, t.Shapes.Count)
        Dim p = t.Shapes("Logo")
        Assert.Equal({49.0, 16.0, 94.0, 58.0}, {p.Left, p.Top, p.Width, p.Height})
        Assert.Equal(30.0, s.Shapes("Logo").Width)
    End Sub

    <Fact> Sub CustomProperty_CreatesThenUpdatesAndSaves()
        Dim f = MakeFile("p.xlsx", "A1", 1), wb = App.Workbooks.Open(f)
        X.CustomProperty(wb, "Tag", "4", "abc")
        ' The same name again updates the value instead of adding a second property.
        X.CustomProperty(wb, "Tag", "4", "xyz")
        Assert.Equal("xyz", wb.CustomDocumentProperties("Tag").Value)
        Assert.Equal("xyz", X.DirectAccess(4, f, "Tag"))    ' mode 4 on the open book
        wb.Close(True)
        Assert.Equal("xyz", App.Workbooks.Open(f).CustomDocumentProperties("Tag").Value)
    End Sub

    <Fact> Sub DirectAccess_Mode2ReadsClosedFile_Mode3ReadsAndWritesOpenBook()
        Dim f = MakeFile("d.xlsx", "B3", 42, "C4", "text")
        ' Another book is open while f is not, so mode 2 reads f from disk.
        App.Workbooks.Add()
        Assert.Equal(42.0, X.DirectAccess(2, f, "B3", "Sheet1"))
        Assert.Equal(0.0, X.DirectAccess(2, f, "D9", "Sheet1"))   ' an empty cell reads as 0
        Assert.Null(X.DirectAccess(2, Path.Combine(Dir, "none.xlsx"), "B3", "Sheet1"))
        Dim wb = App.Workbooks.Open(f)
        ' Tag refers to the C4 Range itself; mode 3 with no sheet reads it as a name.
        wb.Names.Add("Tag", wb.Worksheets("Sheet1").Range("C4"))
        Assert.Equal("text", X.DirectAccess(3, f, "Tag"))
        X.DirectAccess(3, f, "B3", "Sheet1", 7)
        Assert.Equal(7.0, wb.Worksheets("Sheet1").Range("B3").Value)
        Assert.Equal(2, App.Workbooks.Count)   ' the open book stays open
    End Sub

    <Fact> Sub EnableVBA_And_TrustedLoc_WriteExcelSecurityKeys()
        Dim baseKey = "Software\Microsoft\Office\16.0\Excel"
        Try
            X.EnableVBA()
            Assert.Equal(1, My.Computer.Registry.GetValue("HKEY_CURRENT_USER\" & baseKey & "\Security", "AccessVBOM", 0))
            ' Each new path takes the lowest free LocationN; the others stay.
            Dim loc = "HKEY_CURRENT_USER\" & baseKey & "\Security\Trusted Locations"
            My.Computer.Registry.SetValue(loc & "\Location0", "Path", "C:\A")
            ' Location0 and Location2 are taken, so the two new paths get the free numbers 1 and
            ' 3.
            My.Computer.Registry.SetValue(loc & "\Location2", "Path", "C:\B")
            ' Set beforehand so the end of the test can check that TrustedLoc leaves it alone.
            App.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable
            X.TrustedLoc("Excel", {"D:\NEW", "H:\TWO"})
            Assert.Equal("D:\NEW", My.Computer.Registry.GetValue(loc & "\Location1", "Path", Nothing))
            Assert.Equal("H:\TWO", My.Computer.Registry.GetValue(loc & "\Location3", "Path", Nothing))
            Assert.Equal("C:\A", My.Computer.Registry.GetValue(loc & "\Location0", "Path", Nothing))
            Assert.Null(My.Computer.Registry.GetValue(loc & "\Location1", "AllowSubfolders", Nothing))
            ' Found again in any case and with a trailing "\": only AllowSubfolders is set. Then a
            ' subfolder is covered, but D:\NEWX is not.
            X.TrustedLoc("Excel", {"d:\new\", "D:\NEW\SUB", "D:\NEWX"}, True)
            Assert.Equal(1, My.Computer.Registry.GetValue(loc & "\Location1", "AllowSubfolders", 0))
            ' D:\NEWX gets Location4, the lowest number free once 0 to 3 are used.
            Assert.Equal("D:\NEWX", My.Computer.Registry.GetValue(loc & "\Location4", "Path", Nothing))
            ' Substring(18) drops HKEY_CURRENT_USER\ (18 characters); five subkeys means Location0
            ' to Location4 and nothing more.
            Assert.Equal(5, Microsoft.Win32.Registry.CurrentUser.OpenSubKey(loc.Substring(18)).SubKeyCount)
            Assert.Equal(Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityForceDisable, App.AutomationSecurity)
        Finally
            ' False keeps this quiet when the key is absent, so the next run starts with no
            ' Location keys.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Office", False)
        End Try
    End Sub

    <Fact> Sub DelLink_TurnsExternalFormulasIntoValues()
        Dim src = MakeFile("src.xlsx", "B3", 42)
        Dim sh = Sheet1()
        sh.Range("A1").Value = "='" & Dir & "\[src.xlsx]Sheet1'!B3"
        sh.Range("A2").Value = "=1+2"
        ' GetValue(1) reads the first entry of the 1-based array: the full path of src.
        Assert.Equal(src, CType(CType(sh.Parent, XL.Workbook).LinkSources(), Array).GetValue(1))
        X.DelLink()
        Assert.Equal(42.0, sh.Range("A1").Value)
        Assert.False(sh.Range("A1").HasFormula)
        ' Only the linked formula became a value; =1+2 keeps its formula, and no link source is
        ' left.
        Assert.True(sh.Range("A2").HasFormula)
        Assert.Null(CType(sh.Parent, XL.Workbook).LinkSources())
    End Sub

    <Fact> Sub GetColName_LettersOfColumns()
        ' Worked values: 28 is 26 + 2, AB; 702 is 26*26 + 26, ZZ, so 703 starts three letters;
        ' 16384 gives XFD.
        Assert.Equal({"A", "Z", "AB", "ZZ", "AAA", "XFD"}, {X.GetColName(1), X.GetColName(26), X.GetColName(28), X.GetColName(702), X.GetColName(703), X.GetColName(16384)})
    End Sub

    <Fact> Sub InsertPic_FitsOrShrinksPictureAndKeepsProtection()
        Dim wb = App.Workbooks.Open(MakeFile("i.xlsx", "B2", "x")), sh = Sheet1(wb)
        ' 250 by 40 pixels is 187.5 by 30 points, at 0.75 point per pixel.
        Picture("wide.bmp", 250, 40)
        sh.Range("B2:C5").Merge()
        ' The name is found in Dir without its extension; fit fills the merge area with the same
        ' numbers as CopyShape, and B2's text is removed.
        Assert.True(X.InsertPic("wide", sh.Range("B2"), Dir, "fit"))
        Dim p = sh.Shapes("fit")
        Assert.Equal({49.0, 16.0, 94.0, 58.0}, {p.Left, p.Top, p.Width, p.Height})
        Assert.Null(sh.Range("B2").Value)
        sh.Protect("pw")
        ' Worked: height 30*94/187.5 = 15.04, centred in the 60-point area at top 15 + 22.48 =
        ' 37.48; the sheet is still protected afterwards.
        Assert.True(X.InsertPic("wide", sh.Range("B2"), Dir, "small", 1, "pw"))
        p = sh.Shapes("small")   ' 187.5 x 30 points shrunk by 187.5/94 to fit 94 wide
        Assert.Equal(94.0, p.Width, 3) : Assert.Equal(30 * 94 / 187.5, p.Height, 3)
        Assert.Equal(15 + (60 - p.Height) / 2, p.Top, 3)
        Assert.True(sh.ProtectContents)
        ' A missing picture gives False and exactly one message box.
        Dim titles = CloseBoxes(Sub() Assert.False(X.InsertPic("none", sh.Range("B2"), Dir)))
        Assert.Equal({"文件不存在"}, titles)
    End Sub

    <Fact> Sub ReleaseObj_ClosesBookOrQuitsWithLastOne()
        Dim b1 = App.Workbooks.Add(), b2 = App.Workbooks.Add()
        Sheet1(b2).Range("A1").Value = 1
        ' Edited and unsaved, b2 still closes and b1 remains; the last release leaves no book,
        ' with DisplayAlerts True.
        X.ReleaseObj(b2)
        Assert.Equal(1, App.Workbooks.Count)
        X.ReleaseObj(b1)
        Assert.Equal(0, App.Workbooks.Count)
        Assert.True(App.DisplayAlerts)
    End Sub

    <Fact> Sub RngBorder_EdgesOverAreasWithinUsedRange()
        Dim sh = Sheet1()
        sh.Range("B2,F9").Value = 1
        Dim r = sh.Range("B2:C3,E5:F12")
        ' Worked example: B2 and F9 make the used range B2:F9, so the results are first row 2,
        ' first column 2, last row 9 (F12 cut back) and last column 6.
        Assert.Equal({2UI, 2UI, 9UI, 6UI}, {X.RngBorder(r), X.RngBorder(r, 1), X.RngBorder(r, 2), X.RngBorder(r, 3)})
        ' False drops the used-range limit, giving row 12.
        Assert.Equal(12UI, X.RngBorder(r, 2, False))
    End Sub

    <Fact> Sub RngFormula_AllNoneOrMixed()
        Dim sh = Sheet1()
        sh.Range("A1:A2").Value = "=1+1"
        sh.Range("B1").Value = 5
        Assert.Equal(2.0, sh.Range("A1").Value)
        ' The result is 1 when all cells hold formulas, 0 when none does (an empty B2 counts as
        ' none), and 2 when mixed.
        Assert.Equal({1, 0, 2}, {X.RngFormula(sh.Range("A1:A2")), X.RngFormula(sh.Range("B1:B2")), X.RngFormula(sh.Range("A1:B1"))})
    End Sub

    <Fact> Sub MaxNoBlank_LastRowOrColumn()
        Dim sh = Sheet1()
        sh.Range("B7").Value = 1 : sh.Range("D2").Value = "="""""
        Assert.Equal(7L, X.MaxNoBlank(Nothing, sh.Range("A5:C10")))   ' worked example: 5 + 3 - 1
        ' What 1 asks for the last column: D2 makes it 4.
        Assert.Equal(4L, X.MaxNoBlank(sh, What:=1))
        Assert.Equal(2L, X.MaxNoBlank(Nothing, sh.Range("D:D")))      ' a formula giving "" counts
        Assert.Equal(0L, X.MaxNoBlank(Nothing, sh.Range("E1:F3")))
    End Sub

    <Fact> Sub MyClear_ContentsOrOnlyFormulasAndResetsColours()
        Dim sh = Sheet1()
        sh.Range("A1:A3").Value = "=1" : sh.Range("B1:B3").Value = 5
        sh.Range("A1:B3").Font.ColorIndex = 3 : sh.Range("A1:B3").Interior.ColorIndex = 6
        ' False clears formulas only: A1 to A3 are emptied, B1 keeps 5 and B3 lies outside;
        ' colours are reset over every area.
        X.myClear(sh.Range("A1:B2,A3"), False)
        Assert.Equal(New Object() {Nothing, 5.0, Nothing, 5.0}, New Object() {sh.Range("A1").Value, sh.Range("B1").Value, sh.Range("A3").Value, sh.Range("B3").Value})
        Assert.Equal(1, sh.Range("A1:B2,A3").Font.ColorIndex)
        Assert.Equal(-4142, sh.Range("A1:B2,A3").Interior.ColorIndex)
        X.myClear(sh.Range("B1:B2"))
        ' The default clears constants too, so nothing is left in A1:B2.
        Assert.Equal(0.0, App.WorksheetFunction.CountA(sh.Range("A1:B2")))
    End Sub

    ' Needs MyNormal's PinYin tables (the pinyin helper's part).
    <Fact> Sub ShowPinYin_SetsPhoneticText()
        Dim sh = Sheet1()
        sh.Range("A1").Value = " 中国 "
        Assert.True(X.ShowPinYin(sh.Range("A1")))
        Assert.True(sh.Range("A1").Phonetics.Visible)
        Assert.Equal("Zhong Guo", sh.Range("A1").Characters(1, 2).PhoneticCharacters)
        ' An empty cell gives False.
        Assert.False(X.ShowPinYin(sh.Range("A2")))
    End Sub

    <Fact> Sub SubtractRng_ByAddressTextOrByAreas()
        Dim sh = Sheet1()
        sh.Range("A1:E5").Value = 1
        ' Mode 1 subtracts by cells and returns a Range.
        Assert.Equal("$A$1,$E$5", X.SubtractRng(sh.Range("$A$1,$C$3,$E$5"), sh.Range("C3"), 1).Address)
        Assert.Equal("$B$12", X.SubtractRng(sh.Range("$B$1,$B$12"), sh.Range("B1")))   ' a whole area only
        ' Cutting B2 from A1:C3 leaves rows 1 and 3 whole, then A2 and C2 as separate areas.
        Assert.Equal("$A$1:$C$1,$A$3:$C$3,$A$2,$C$2", X.SubtractRng(sh.Range("A1:C3"), sh.Range("B2"), 1).Address)
        ' The default returns text; with B2 not among the areas, the result is empty, not A1's
        ' address.
        Assert.Equal("", X.SubtractRng(sh.Range("A1"), sh.Range("B2")))
    End Sub

    <Fact> Sub WrapJustify_WrapsTopLeft()
        Dim r = Sheet1().Range("A1:B2")
        X.WrapJustify(r)
        Assert.Equal(New Object() {True, -4131, -4160}, New Object() {r.WrapText, r.HorizontalAlignment, r.VerticalAlignment})
    End Sub

    <Fact> Sub XLOpenCheck_ClosedSamePathOrOtherPath()
        Dim f = MakeFile("o.xlsx", "A1", 1), other = Path.Combine(NewFolder(), "o.xlsx")
        Assert.Equal(0US, X.XLOpenCheck(f))
        App.Workbooks.Open(f)
        Assert.Equal(1US, X.XLOpenCheck(f))
        ' The same name in another folder gives 2; with 2 as the second argument, the open o.xlsx
        ' is closed too.
        Assert.Equal(2US, X.XLOpenCheck(other, 2))
        Assert.Equal(0, App.Workbooks.Count)
    End Sub
End Class
