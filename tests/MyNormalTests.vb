' MyNormal's jobs (PinYin needs LANG=zh_CN.UTF-8, the dialogs and boxes Xvfb, MultiLevelDir MONO_IOMAP=all).

Public Class MyNormalTests
    ''' <summary>
    ''' xUnit builds a new test class for each Fact, so every test here starts from a fresh MyNormal
    ''' with nothing loaded from an earlier test.
    ''' </summary>
    Private ReadOnly m As New MyNormal

    <Fact> Sub MultiLevelDir_MakesABackslashPathLevelByLevel()
        Dim root = NewFolder()
        ' The doubled and trailing backslashes must not add empty levels; the check uses
        ' Path.Combine, so it holds whichever separator the platform uses.
        m.MultiLevelDir(root & "\a\\b\")
        Assert.True(Directory.Exists(Path.Combine(root, "a", "b")))
    End Sub

    <Fact> Sub OptiValue_TrimsTextButLeavesNumbers()
        Assert.Equal("a b", m.OptiValue("  a b  "))
        ' With True, inner spaces go from text, but " 5 " comes back untouched, spaces and all,
        ' because it reads as a number.
        Assert.Equal("ab", m.OptiValue(" a b ", True))
        Assert.Equal(" 5 ", m.OptiValue(" 5 ", True))
    End Sub

    <Fact> Sub PinYin_GivesEachStyle()
        ' A new MyNormal starts with no table; the first call in style 1 must load the numbered one.
        Assert.Equal("zhong1 guo2", m.PinYin("中国", " ", 1))
        Assert.Equal("zhong guo", m.PinYin("中国", " ", 2))
        Assert.Equal("z g", m.PinYin("中国", " ", 3))
        ' Style 4 joins every tone-marked reading of a character with "/", so 中 gives both of its
        ' readings.
        Assert.Equal("zhōng/zhòng guó", m.PinYin("中国", " ", 4))
        Assert.Equal("Zhong Guo", m.PinYin("中国", " ", 2, True))
        ' Style 1 is asked for again after styles 2 to 4 and must still give the numbered
        ' readings.
        Assert.Equal("zhong1 guo2", m.PinYin("中国", " ", 1))
    End Sub

    <Fact> Sub PinYin_TablesCoverGB2312AndLeaveOtherCharacters()
        ' 啊 (B0A1) is the first hanzi, without its neutral reading; 座 (D7F9) ends row 55; 齄 (F7FE) is the last.
        Assert.Equal("a1", m.PinYin("啊", " ", 1))
        Assert.Equal("ā/á/ǎ/à", m.PinYin("啊", " ", 4))
        Assert.Equal("zuo4", m.PinYin("座", " ", 1))
        Assert.Equal("zha1", m.PinYin("齄", " ", 1))
        ' Letters, digits, full-width symbols (A3C1, below the table) and GBK-only hanzi (丂 8140, 癅 B040) stay.
        Assert.Equal("ABC zhong1 guo2 12", m.PinYin(" ABC中国12 ", " ", 1))
        Assert.Equal("Ａ丂癅", m.PinYin("Ａ丂癅", " ", 1))
        ' Input that is only spaces gives an empty string, just as the spaces around " ABC中国12 "
        ' are trimmed.
        Assert.Equal("", m.PinYin("  ", " ", 1))
    End Sub

    <Fact> Sub PinYin_FirUCapitalisesEverySyllable()
        ' With an empty separator the syllables run together and only the capitals show where each
        ' begins.
        Assert.Equal("Zhong1Guo2", m.PinYin("中国", "", 1, True))
        Assert.Equal("Zhōng/Zhòng Guó", m.PinYin("中国", " ", 4, True))
        ' The ü is kept, and a plain letter after a hanzi is capitalised too.
        Assert.Equal("Lü4 A", m.PinYin("绿a", " ", 1, True))
    End Sub

    <Fact> Sub RoundToMultiple_RoundsDownNearestOrUp()
        ' Base 5 at one decimal means steps of 0.5: 12.34 lies 0.34 above 12.0 and 0.16 below
        ' 12.5, so rounding down gives 12.0 while nearest and up give 12.5.
        Assert.Equal(12.0, m.RoundToMultiple(12.34, 5, 1, -1))
        Assert.Equal(12.5, m.RoundToMultiple(12.34, 5, 1))
        Assert.Equal(12.5, m.RoundToMultiple(12.34, 5, 1, 1))
        Assert.Equal(20.0, m.RoundToMultiple(21, 10, 0, -1))
        Assert.Equal(30.0, m.RoundToMultiple(21, 10, 0, 1))
        ' With digits and direction left out, 249 goes to 200, the nearer hundred.
        Assert.Equal(200.0, m.RoundToMultiple(249, 100))
    End Sub

    <Fact> Sub RoundToMultiple_HalvesGoToEvenAndOtherBasesAreRefused()
        ' 25 is exactly halfway between 20 and 30 and goes to 20, the even multiple.
        Assert.Equal(20.0, m.RoundToMultiple(25, 10))
        Dim r As Object = Nothing
        Assert.Single(CloseBoxes(Sub() r = m.RoundToMultiple(7, 3)))
        Assert.Equal(0, r)
    End Sub

    <Fact> Sub SortString_GivesDistinctDigitsAndLettersInOrder()
        ' Spaces and "-" are dropped, the repeated 3 appears once, letters are upper-cased, and
        ' digits sort before letters.
        Assert.Equal("3ABZ", m.SortString(" b3a3-z "))
        Assert.Equal("", m.SortString("  "))
    End Sub

    <Fact> Sub ToNumber_ReadsLeadingNumbers()
        ' Each item becomes the Double read from its start: "12abc" gives 12 and "x" gives 0.
        Assert.Equal(New Object() {12.0, 0.0, 3.5}, m.toNumber(New Object() {"12abc", "x", "3.5"}))
    End Sub

    <Fact> Sub TWOtoOne_TakesAColumnOrARowUpperCased()
        Dim a(,) As Object = {{"a", "x"}, {DBNull.Value, "y"}}
        ' A positive index takes that 1-based column and a negative one that row; DBNull becomes
        ' "" and text is upper-cased.
        Assert.Equal(New Object() {"A", ""}, m.TWOtoOne(a, 1))
        Assert.Equal(New Object() {"", "Y"}, m.TWOtoOne(a, -2))
        ' A 1-based array, as Excel's Range.Value gives it
        Dim b As Array = Array.CreateInstance(GetType(Object), {2, 2}, {1, 1})
        b.SetValue("p", 1, 2) : b.SetValue("q", 2, 2)
        ' The array's own lower bound is used, so column 2 here is the one set with SetValue.
        Assert.Equal(New Object() {"P", "Q"}, m.TWOtoOne(b, 2))
        ' A row or column that isn't there fails rather than giving blanks.
        Assert.Throws(Of IndexOutOfRangeException)(Function() m.TWOtoOne(b, 3))
    End Sub

    <Fact> Sub TyreDin_ReadsTheRimSize()
        Assert.Equal(16.0F, m.TyreDin("205/55R16"))
        ' R406 is read as a rim in millimetres; 406 / 25.4 ≈ 15.98, which comes back as 16.
        Assert.Equal(16.0F, m.TyreDin(" 205/55 R406 "))
        ' Without an R there is no rim size, and the result is 0.
        Assert.Equal(0.0F, m.TyreDin("16"))
        Assert.Equal(0.0F, m.TyreDin("Rxx"))
    End Sub

    <Fact> Sub MyString_AddsAndRemovesTags()
        ' Tags are wrapped in "-"; adding a tag that is already present leaves the string as it
        ' was.
        Assert.Equal("-a-", m.MyString("", "a", True))
        Assert.Equal("-a-b-", m.MyString("-a-", "b", True))
        Assert.Equal("-ab-", m.MyString("-ab-", "ab", True))
        Assert.Equal("-a-c-", m.MyString("-a-b-c-", "b", False))
        ' Only a whole tag is removed, so "ab" leaves "-abc-" alone; removing the last tag leaves
        ' "".
        Assert.Equal("-abc-", m.MyString("-abc-", "ab", False))
        Assert.Equal("", m.MyString("-a-", "a", False))
    End Sub

    <Fact> Sub MyVal_ReadsTheLeadingNumber()
        Assert.Equal(12.5, m.MyVal("12.5mm"))
        ' Reading stops at the second dot, so 123.22 is returned.
        Assert.Equal(123.22, m.MyVal("123.22.22"))
        Assert.Equal(0.0, m.MyVal("mm12"))
        Assert.Equal(0.0, m.MyVal(""))
    End Sub

    <Fact> Sub MyFolderDialog_GivesTheChosenFolderOrEmpty()
        Dim d = NewFolder(), r As String = Nothing
        ' OK presses the dialog's accept button; exactly one dialog must be shown.
        Assert.Single(CloseBoxes(Sub() r = m.MyFolderDialog("pick", d), DialogResult.OK))
        Assert.Equal(d, r)
        CloseBoxes(Sub() r = m.MyFolderDialog("pick", d))
        Assert.Equal("", r)
    End Sub

    <Fact> Sub MyOpenFlDialog_GivesTheChosenFileOrNothing()
        Dim d = NewFolder(), f = Path.Combine(d, "a.xlsx"), r As Object = ""
        File.WriteAllText(f, "")
        Assert.Single(CloseBoxes(Sub() r = m.myOpenFlDialog(f), DialogResult.OK))
        Assert.Equal(f, r)
        CloseBoxes(Sub() r = m.myOpenFlDialog(f))
        Assert.Null(r)
    End Sub

    <Fact> Sub MyOpenFlDialog_AddsTheFilterExtensionAndGivesAnArrayForMultiSelect()
        Dim d = NewFolder(), f = Path.Combine(d, "b.xlsm"), r As Object = Nothing
        File.WriteAllText(f, "")
        ' Only the name "b" is given, and the file that comes back ends in .xlsm, the extension of
        ' filter 2 in class 0.
        CloseBoxes(Sub() r = m.myOpenFlDialog(d, "b", "", 0, 2), DialogResult.OK)
        Assert.Equal(f, r)
        ' Word/Excel/PDF's second filter is Excel's; class 4 starts with drawings, class 3 is Access.
        For Each n In {"report.doc", "report.xlsx", "plan.accdb", "plan.dwg", "data.accdb"}
            File.WriteAllText(Path.Combine(d, n), "")
        Next
        ' Each case gives a file name, a class and a filter; a file with the same base name but
        ' another extension sits beside it, so the chosen filter decides which file is found.
        For Each c In {({"report.xlsx", 2, 2}), ({"plan.dwg", 4, 1}), ({"data.accdb", 3, 1})}
            CloseBoxes(Sub() r = m.myOpenFlDialog(d, Path.GetFileNameWithoutExtension(c(0)), "", c(1), c(2)), DialogResult.OK)
            Assert.Equal(Path.Combine(d, c(0)), r)
        Next
        CloseBoxes(Sub() r = m.myOpenFlDialog(f, MSelect:=True), DialogResult.OK)
        Assert.Equal({f}, r)
    End Sub

    <Fact> Sub MySaveFlDialog_GivesTheChosenPathOrEmpty()
        Dim d = NewFolder(), f = Path.Combine(d, "new.xlsx"), r As String = Nothing
        Assert.Single(CloseBoxes(Sub() r = m.mySaveFlDialog(f, "", "Save it"), DialogResult.OK))
        ' The start folder gets a "\" at its end, which Mono keeps in the path it gives back.
        Assert.Equal(f, r.Replace("\", "/"))
        CloseBoxes(Sub() r = m.mySaveFlDialog(f))
        Assert.Equal("", r)
    End Sub

    <Fact> Sub VerifyNum_AcceptsPositiveNumbersWithOneNonZeroDecimal()
        Assert.Empty(CloseBoxes(Sub()
                                    Assert.True(m.VerifyNum(" 12 "))
                                    Assert.True(m.VerifyNum("0.5"))
                                    Assert.True(m.VerifyNum(3))
                                End Sub))
        ' Two decimals, a zero decimal, zero, negatives and text each show the same single error
        ' box and give False.
        For Each v In {"1.25", "1.0", "0", "-2", "-1.5", "-0.5", "x"}
            Dim r As Boolean = True
            Assert.Equal({"数值错误"}, CloseBoxes(Sub() r = m.VerifyNum(v)))
            Assert.False(r, v)
        Next
    End Sub

    <Fact> Sub VerifyPINT_AcceptsPositiveWholeNumbers()
        Assert.Empty(CloseBoxes(Sub() Assert.True(m.VerifyPINT(" 5 "))))
        ' A leading zero, a ".0" and a fractional number are refused, while " 5 " with spaces is
        ' accepted.
        For Each v As Object In {"05", "5.0", 2.5, "0", "x"}
            Dim r As Boolean = True
            Assert.Equal({"数值错误"}, CloseBoxes(Sub() r = m.VerifyPINT(v)))
            Assert.False(r, CStr(v))
        Next
    End Sub
End Class
