' Wraps one Excel Application object given to the constructor and offers helpers to read and write
' cells, ranges, shapes, pictures and document properties, and to adjust Office settings in the
' current user's registry. Most helpers work through the shared xlApp field, so it must stay set
' until Dispose clears it. DirectAccess is the central reader: CheckBk builds on it, and depending
' on the mode it calls XLOpenCheck, GetExcel and UnZip, while XLOpenCheck in turn can call
' CloseBook. Range helpers such as CopyRng and SubtractRng use MaxNoBlank and RngBorder to find
' the filled edges of a range before copying, clearing or cutting it. Several helpers switch
' EnableEvents or DisplayAlerts off around their work and put the saved value back afterwards.
Imports System.IO

Partial Public Class MyExcel
    Inherits MyNormal
    Implements IDisposable

    ''' <summary>
    ''' The Excel instance that most helpers act on. GetColName, WrapJustify and GetExcel do not use
    ''' it, but any method that does will fail once Dispose has set it to Nothing.
    ''' </summary>
    Private Property xlApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Stores the caller's application as is. No new Excel process is started here.
    ''' </summary>
    Public Sub New(oneXLApp As Microsoft.Office.Interop.Excel.Application)
        Me.xlApp = oneXLApp
    End Sub

    ''' <summary>
    ''' Only drops the reference to the application. Excel is neither closed nor quit, and the
    ''' finalizer is suppressed because nothing else needs cleanup.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        xlApp = Nothing
    End Sub
    ''' <summary>
    ''' Returns True when SpcID occurs inside the text read from the target. In mode 0 the value
    ''' comes from a workbook already open in xlApp and SpcID is left unchanged. In any other mode
    ''' the value is read through DirectAccess, and on a hit SpcID is overwritten with the whole
    ''' value read. CloseIt is passed on to DirectAccess.
    ''' </summary>
    Public Function CheckBk(mode As Integer, FileN As String, ByRef SpcID As String, Optional TagInfo As Object = Nothing, Optional ShtN As Object = Nothing, Optional CloseIt As Integer = 0) As Boolean
        Select Case mode
            Case 0
                'xlA1地址不区分大小写
                If ShtN > "" Then
                    If InStr(xlApp.Workbooks(FileN).Worksheets(ShtN).Range(TagInfo).Value, SpcID) > 0 Then CheckBk = True
                ElseIf InStr(xlApp.Range("'" & FileN & "'" & TagInfo).Value, SpcID) > 0 Then
                    CheckBk = True
                End If
            Case Else
                ' NewValue is left out, so DirectAccess only reads. A result of Nothing makes
                ' InStr return 0, and CheckBk stays False.
                Dim xValue = DirectAccess(mode, FileN, TagInfo, ShtN, , CloseIt)
                If InStr(xValue, SpcID) > 0 Then
                    CheckBk = True : SpcID = xValue
                End If
                xValue = Nothing
        End Select
    End Function
    ''' <summary>
    ''' Lookup by name throws when the sheet is missing. That exception is swallowed, so the
    ''' function then returns False instead of raising.
    ''' </summary>
    Public Function CheckSheet(ShtName As String, BkObj As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        Try
            If ShtName = BkObj.Worksheets(ShtName).name Then CheckSheet = True
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Keeps closing the workbook until it is really gone. A plain Close can leave it open, for
    ''' instance when Excel asks about unsaved changes and the user cancels. The check after the
    ''' close catches this, warns and calls CloseBook again with the same SaveAs choice.
    ''' </summary>
    Public Sub CloseBook(WbName As String, Optional SaveAs As Boolean = False)
        If SaveAs Then
            ' When the dialog helper returns a non-empty path, the workbook is saved there as it
            ' closes. An empty result closes it without saving.
            Dim FileN As String = mySaveFlDialog(WbName, "", "另存为", 1)
            If FileN > "" Then
                xlApp.Workbooks(WbName).Close(True, FileN)
            Else
                xlApp.Workbooks(WbName).Close(False)
            End If
        Else
            xlApp.Workbooks(WbName).Close()
        End If
        ' Reading the name throws once the workbook has left the collection. The Catch ends the
        ' method quietly, and only a successful read leads to the warning and the retry.
        Try
            Dim FN1 As String = xlApp.Workbooks(WbName).Name
            MsgBox("必需关闭工作簿：" & WbName, MsgBoxStyle.Exclamation, "警告")
            CloseBook(WbName, SaveAs)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only the first cell of tRng gets the value, but the colours are applied to the whole of
    ''' tRng. Numbers are copied unchanged. Other values are trimmed, so a formula result lands as a
    ''' constant. Errors are ignored throughout.
    ''' </summary>
    Public Sub CopyCell(tRng As Microsoft.Office.Interop.Excel.Range, sRng As Microsoft.Office.Interop.Excel.Range, Optional withColor As Boolean = False)
        On Error Resume Next
        If IsNumeric(sRng.Value) Then
            tRng.Item(1).value = sRng.Value   '%Q特殊处理
        Else
            tRng.Item(1).Value = Trim(sRng.Value)   '源可能是 d1+c1 取值
        End If

        If withColor Then
            tRng.Font.ColorIndex = sRng.Font.ColorIndex
            tRng.Interior.ColorIndex = sRng.Interior.ColorIndex
        End If
    End Sub
    ''' <summary>
    ''' Copies the values of sRng, cut down to its last non-blank row, to one of three targets. With
    ''' no target object, the same address on tagSht is used. With a Range target, the block is
    ''' shifted so its top-left cell lands on it. With a number, that number is the target column on
    ''' tagSht. The return is the written range, or with reType 1 the last non-blank row of that
    ''' range. When sRng has no data rows, nothing is copied and Nothing is returned.
    ''' </summary>
    Public Function CopyRng(sRng As Microsoft.Office.Interop.Excel.Range, Optional tagObject As Object = Nothing, Optional tagSht As Microsoft.Office.Interop.Excel.Worksheet = Nothing, Optional NoHeader As Boolean = False, Optional ClearCol As Boolean = True, Optional ClearEnd As Integer = 0, Optional reType As Integer = 0)
        Dim sFirstRow As Long, sFirstCol As Long, iMax As Long, jMax As Long
        Dim cPos As Integer
        ' NoHeader skips the first row of sRng, so only the rows below a title row are copied.
        If NoHeader Then sFirstRow = sRng.Row + 1 Else sFirstRow = sRng.Row
        sFirstCol = sRng.Column
        ' MaxNoBlank returns the last row inside sRng that holds any non-blank cell, or 0 when
        ' every row is blank.
        iMax = MaxNoBlank(Nothing, sRng)
        If iMax >= sFirstRow Then   '要考虑话单列为空的情况
            ' Trims the source to its data rows. E.g. sRng A1:C1000 with NoHeader and data down to
            ' row 50 becomes A2:C50.
            sRng = xlApp.Intersect(sRng, sRng.Parent.Rows(sFirstRow & ":" & iMax))
            If tagObject Is Nothing Then
                CopyRng = tagSht.Range(sRng.Address)
            ElseIf TypeName(tagObject) = "Range" Then
                tagSht = tagObject.Parent
                ' Row shift between the source block and the target cell. E.g. a source starting
                ' at row 2 and a target at B10 give cPos 8, and the column shift is 2 minus the
                ' source's first column.
                cPos = tagObject.Row - sFirstRow
                iMax += cPos
                CopyRng = tagObject.Parent.Range(sRng.Address).Offset(cPos, tagObject.Column - sFirstCol)
            Else
                ' A numeric target is a column number on the same rows. E.g. 5 with a source
                ' starting in column 1 moves the block four columns right.
                CopyRng = tagSht.Range(sRng.Address).Offset(, tagObject - sFirstCol)
            End If
            ' Clearing the entire target columns also removes their formats, before the new values
            ' are written.
            If ClearCol Then CopyRng.EntireColumn.Clear
            ' Value2 transfers raw values only, so formats, formulas and date formatting of the
            ' source are not carried over.
            CopyRng.Value2 = sRng.Value2
            ' The last filled row of the written block marks where stale data below it begins.
            iMax = MaxNoBlank(Nothing, CopyRng)   '如有目的区域最小行记录
            ' ClearEnd 1 clears whole rows from below the block down to the sheet's last non-blank
            ' row. ClearEnd 2 does the same only within the target columns. E.g. a block ending at
            ' row 50 with old data to row 80 has rows 51:80 cleared.
            If ClearEnd = 1 Then
                jMax = MaxNoBlank(tagSht)
                If jMax > iMax Then
                    tagSht.Rows(iMax + 1 & ":" & jMax).ClearContents '要动态计算 sRng
                End If
            ElseIf ClearEnd = 2 Then
                jMax = MaxNoBlank(Nothing, CopyRng.EntireColumn)
                If jMax > iMax Then
                    xlApp.Intersect(tagSht.Rows(iMax + 1 & ":" & jMax), CopyRng.EntireColumn).ClearContents
                End If
            End If
            If reType = 1 Then CopyRng = iMax
        End If
    End Function
    ''' <summary>
    ''' Copies the shape named sName from Sht onto the sheet of tRng and fits it inside the merge
    ''' area of tRng with a one-point margin on each side. When the target sheet differs from Sht, a
    ''' shape with that name already on the target is deleted first, so the later lookup by name
    ''' finds the new copy. All errors are ignored, including a missing shape.
    ''' </summary>
    Public Sub CopyShape(Sht As Microsoft.Office.Interop.Excel.Worksheet, sName As String, tRng As Microsoft.Office.Interop.Excel.Range)
        On Error Resume Next
        '复制一个Shape对象到tRng
        Dim SrcSht As Microsoft.Office.Interop.Excel.Worksheet, myshape As Microsoft.Office.Interop.Excel.Shape
        SrcSht = tRng.Parent
        If SrcSht IsNot Sht Then SrcSht.Shapes.Item(sName).Delete() '当复制到同表时不用删除
        Sht.Shapes.Item(sName).Copy() '在不同表中复制不影响 shapes.count，同表则是新增1个
        tRng = tRng.MergeArea
        tRng.PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteComments)
        ' The shape is found by name on the target sheet after pasting, then moved and sized to
        ' the merged cell.
        myshape = SrcSht.Shapes.Item(sName)
        myshape.Left = tRng.Left + 1
        myshape.Top = tRng.Top + 1
        myshape.Width = tRng.Width - 2
        myshape.Height = tRng.Height - 2
        myshape = Nothing : SrcSht = Nothing
    End Sub
    ''' <summary>
    ''' Adds a custom document property, where the type argument goes to Add as its type. If Add
    ''' throws, for instance because a property with that name already exists, the existing
    ''' property's value is overwritten instead.
    ''' </summary>
    Public Sub CustomProperty(wb As Microsoft.Office.Interop.Excel.Workbook, name As String, type As String, value As Object)
        Dim CustomDocumentProperties = wb.CustomDocumentProperties
        Try
            CustomDocumentProperties.add(name, False, type, value)
        Catch ex As Exception
            CustomDocumentProperties.item(name).value = value
        End Try
        CustomDocumentProperties = Nothing
    End Sub
    ''' <summary>
    ''' Reads, and in modes 1 and 3 can write, a value in a workbook file. Mode 1 queries the file
    ''' through ADO and the ACE provider without Excel. Mode 2 evaluates an external reference. Mode
    ''' 3 opens the workbook in Excel to read or write a range. Mode 4 opens it to read a custom
    ''' document property. Any other mode extracts the property from the package's custom.xml. The
    ''' result is Nothing when the file is missing, when any step fails (after a message box), or
    ''' when the value is DBNull.
    ''' </summary>
    Public Function DirectAccess(mode As Integer, FileN As String, Optional TagInfo As Object = Nothing, Optional ShtN As Object = Nothing, Optional NewValue As Object = Nothing, Optional CloseIt As Integer = 0)
        Dim Conn As New ADODB.Connection
        Dim rst As New ADODB.Recordset
        Dim Cmmd As String
        Dim Rng As Microsoft.Office.Interop.Excel.Range
        Dim BkObj As Microsoft.Office.Interop.Excel.Workbook = Nothing
        'xlA1地址不区分大小写
        On Error GoTo L0
        DirectAccess = Nothing
        If Not File.Exists(FileN) Then Exit Function
        Select Case mode
            Case 1
                Dim myShtN() As Object, myTagInfo() As Object, i As UShort, Action As UShort

                Conn.Provider = "Microsoft.ACE.OLEDB.12.0"
                ' HDR=NO treats the first row as data rather than column names, so addresses match
                ' sheet rows. IMEX=1 reads mixed-type columns as text; it opens the file read-only, so
                ' it is left out when NewValue is to be written.
                Conn.ConnectionString = "Data Source=" & FileN & ";Extended Properties='Excel 12.0 Xml;HDR=NO" & If(NewValue Is Nothing, ";IMEX=1", "") & "';"
                Conn.Open()
                ' Builds two parallel arrays, so query i pairs sheet myShtN(i) with address
                ' myTagInfo(i). A scalar on one side is repeated to the length of the array on the
                ' other. E.g. TagInfo {"A1","B2"} with ShtN "Data" gives sheets {"Data","Data"}.
                If IsArray(TagInfo) Then
                    myTagInfo = TagInfo
                    If IsArray(ShtN) Then
                        myShtN = ShtN
                    Else
                        ReDim myShtN(UBound(TagInfo))
                        For i = 0 To UBound(myShtN)
                            myShtN(i) = ShtN
                        Next
                    End If
                ElseIf IsArray(ShtN) Then
                    myShtN = ShtN
                    ReDim myTagInfo(UBound(ShtN))
                    For i = 0 To UBound(myTagInfo)
                        myTagInfo(i) = TagInfo
                    Next
                Else
                    ReDim myTagInfo(0)
                    ReDim myShtN(0)
                    myTagInfo(0) = TagInfo
                    myShtN(0) = ShtN
                End If
                ' Writing needs an updatable recordset, so a pessimistic lock is used when
                ' NewValue is given; otherwise the recordset is read-only.
                If NewValue IsNot Nothing Then Action = ADODB.LockTypeEnum.adLockPessimistic Else Action = ADODB.LockTypeEnum.adLockReadOnly '1 只读  2 可更新
                Dim XValue(UBound(myTagInfo))
                For i = 0 To UBound(myTagInfo)
                    If myShtN(i) Is Nothing Then
                        ' With no sheet name, TagInfo is taken as a complete table name, such as a
                        ' sheet name ending in $ or a named range.
                        Cmmd = "select * from [" & myTagInfo(i) & "]"
                    Else
                        If myTagInfo(i) IsNot Nothing Then '限制有效取值，限制是 MaxRows 单表对象行数上限，否则一行表外私用空间也无法操作
                            If InStr(myTagInfo(i), "$") > 0 Then myTagInfo(i) = Replace(myTagInfo(i), "$", "") '不能省略 $ 否则只能有1行取值
                            ' Normalises the address to a range form. E.g. "$B$2" becomes "B2",
                            ' then "B2:B2", and the query reads from [Data$B2:B2].
                            If InStr(myTagInfo(i), ":") = 0 Then myTagInfo(i) = myTagInfo(i) & ":" & myTagInfo(i)
                            Cmmd = "select  * from [" & myShtN(i) & "$" & myTagInfo(i) & "]"
                        Else
                            Cmmd = "select  * from [" & myShtN(i) & "$]"
                        End If
                    End If
                    ' The same Recordset object serves every query, so the one left open by the
                    ' previous pass is closed first.
                    If rst.State > 0 Then rst.Close()
                    rst.Open(Cmmd, Conn, ADODB.CursorTypeEnum.adOpenForwardOnly, Action) 'ADO 锁

                    ' GetRows gives a two-dimensional array indexed by field, then record. A
                    ' single cell therefore yields a 1×1 array, which is unwrapped to the bare
                    ' value on the next line.
                    XValue(i) = rst.GetRows()

                    If XValue(i).length = 1 Then XValue(i) = XValue(i)(0, 0)
                Next
                myTagInfo = Nothing : myShtN = Nothing
                ' One query returns its scalar or its array directly. Several queries return an
                ' array with one result per query, in the order of TagInfo.
                If XValue.Length = 1 Then
                    If IsArray(XValue(0)) AndAlso XValue(0).length = 1 Then
                        DirectAccess = XValue(0)(0, 0)
                    Else
                        DirectAccess = XValue(0)
                    End If
                Else
                    DirectAccess = XValue
                End If
                ' The write goes only to the first field of the last query's recordset. For a text
                ' field, NewValue is converted to String first. GetRows left the recordset at its end,
                ' so it goes back to the first record.
                If NewValue IsNot Nothing Then
                    rst.MoveFirst()
                    If TypeName(rst.Fields(0).Value) = "String" Then
                        If TypeName(NewValue) <> "String" Then
                            rst.Fields(0).Value = CStr(NewValue)
                        Else
                            rst.Fields(0).Value = NewValue
                        End If
                    Else
                        rst.Fields(0).Value = NewValue
                    End If
                    rst.Update()
                End If
                ' Closing the recordset after Update ends the ADO session on the file.
                rst.Close() : Conn.Close()
                rst = Nothing : Conn = Nothing
            ' Builds an external reference in the form 'dir\[file]sheet'!address and evaluates it
            ' with ExecuteExcel4Macro, which reads a closed file without opening it. E.g. FileN
            ' "C:\d\B.xlsx", ShtN "S1" and TagInfo "C2" give "'C:\d\[B.xlsx]S1'!R2C3" on the Excel
            ' branch.
            Case 2
                ' On Excel, the address is resolved through xlApp.Range and converted to R1C1, so
                ' TagInfo must be a plain cell address. Otherwise the text is passed through
                ' ConvertFormula and stays in A1 form.
                If xlApp.Name = "Microsoft Excel" Then
                    Cmmd = "'" & Path.GetDirectoryName(FileN) & "\[" & Path.GetFileName(FileN) & "]" & ShtN & "'!" & xlApp.Range(TagInfo).Address(, , Microsoft.Office.Interop.Excel.XlReferenceStyle.xlR1C1)
                Else
                    Cmmd = "=" & TagInfo
                    Cmmd = xlApp.ConvertFormula(Cmmd, Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1, , Microsoft.Office.Interop.Excel.XlReferenceStyle.xlA1)
                    ' Drops the leading "=" that was added only so ConvertFormula would accept the
                    ' text.
                    Cmmd = Right(Cmmd, Len(Cmmd) - 1)
                    Cmmd = "'" & Path.GetDirectoryName(FileN) & "\[" & Path.GetFileName(FileN) & "]" & ShtN & "'!" & Cmmd
                End If
                DirectAccess = xlApp.ExecuteExcel4Macro(Cmmd)
            Case 3 '函数具有透传性  '现仅支持xlsx
                ' With CloseWhat 2 and SaveIt 1, a different file open under the same name is
                ' saved and closed so this one can be opened. The result is 1 only when this exact
                ' file is already open, and that workbook is then reused.
                Dim InUse As Integer = XLOpenCheck(FileN, 2, 1)
                Dim sEnablevents As Boolean
                If InUse = 1 Then
                    BkObj = xlApp.Workbooks(Path.GetFileName(FileN))
                Else
                    ' Events are switched off while opening, so the workbook's open handlers do
                    ' not run, and the previous setting is put back.
                    sEnablevents = xlApp.EnableEvents : xlApp.EnableEvents = False
                    BkObj = GetExcel(FileN)
                    xlApp.EnableEvents = sEnablevents
                End If
                ' Without a sheet name, TagInfo is appended after the workbook name and "!" and
                ' resolved through the application.
                If ShtN = "" Then
                    Rng = xlApp.Range(BkObj.Name & "!" & TagInfo)
                Else
                    Rng = BkObj.Worksheets(ShtN).Range(TagInfo)
                End If
                ' A call without NewValue reads the range. A call with one writes it and returns
                ' Nothing.
                If NewValue Is Nothing Then
                    DirectAccess = Rng.Value
                Else
                    Rng.Value = NewValue
                End If
                ' Only a workbook opened by this call is closed; one already open stays open.
                ' CloseIt 1 discards changes. Any other positive value saves first, after making
                ' the first window visible, because GetExcel hid it and window visibility is
                ' stored with the file.
                If InUse <> 1 And CloseIt > 0 Then
                    If CloseIt = 1 Then '不保存
                        BkObj.Close(False)
                        '以下两项功能不同，Close() 无 SaveChanges 为假名，所有问题均来源于 Close() 默认为假没保存
                    Else
                        '后台运行的工作表（默认1） Visible=0 (xlSheetHidden) VeryHidden=2 (xlSheetVeryHidden) VeryHidden 所属工作表程序不能改变
                        If Not BkObj.Windows(1).Visible Then BkObj.Windows(1).Visible = True
                        BkObj.Save() : BkObj.Close()
                    End If
                    BkObj = Nothing
                End If
            Case 4
                Dim sEnablevents As Boolean = xlApp.EnableEvents
                ' Events are switched off before the open check as well as the open, so no handler
                ' runs while the workbook is located or opened.
                If sEnablevents Then xlApp.EnableEvents = False '有正在运行的进程开启事件却卡在此处而不执行关闭
                Dim InUse As Integer = XLOpenCheck(FileN, 2, 1)
                If InUse = 1 Then
                    BkObj = xlApp.Workbooks(Path.GetFileName(FileN))
                Else
                    BkObj = GetExcel(FileN)
                End If
                DirectAccess = BkObj.CustomDocumentProperties(TagInfo).Value
                ' A workbook opened here is closed without saving only when CloseIt is positive;
                ' reading a property changes nothing to save.
                If InUse <> 1 And CloseIt > 0 Then
                    BkObj.Close(False) : BkObj = Nothing
                End If
                If sEnablevents Then xlApp.EnableEvents = sEnablevents
            Case Else
                '2层以上目录的压缩包暂不处理，实行的子目录将被同名目录整体覆盖
                Dim TmpName As String = My.Computer.Name : If TmpName = "" Then TmpName = "~temp"
                ' The temporary folder sits next to FileN and is named after the computer, with
                ' "~temp" when that name is empty.
                Dim TmpFolder As String = Path.GetDirectoryName(FileN) & "\" & TmpName
                ' UnZip returns 2 only when custom.xml was extracted, 1 when the copy worked but
                ' extraction failed, and 0 otherwise.
                Dim x = UnZip(FileN, TmpFolder, "docProps\custom.xml")
                If x = 2 Then
                    FileN = TmpFolder & "\custom.xml" : TmpName = My.Computer.FileSystem.ReadAllText(FileN)
                    Cmmd = "name=" & Chr(34) & TagInfo & Chr(34)
                    Dim h As Integer = InStr(TmpName, Cmmd)
                    If h > 0 Then
                        ' Skips the ">" that closes the property's own tag and finds the one that
                        ' closes its value tag. E.g. in <property …
                        ' name="Ver"><vt:lpwstr>3</vt:lpwstr>, the text between that ">" and the
                        ' next "<" is "3".
                        h = InStr(h + Len(Cmmd) + 1, TmpName, ">") + 1
                        Dim j = InStr(h, TmpName, "<")
                        DirectAccess = Mid(TmpName, h, j - h)
                    End If
                End If
                ' With CloseIt positive, the whole temporary folder is removed whenever the copy
                ' happened. Otherwise only the extracted custom.xml is deleted.
                If CloseIt > 0 Then
                    If x > 0 Then My.Computer.FileSystem.DeleteDirectory(TmpFolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Else
                    If x = 2 Then My.Computer.FileSystem.DeleteFile(FileN)
                End If
        End Select
        ' ADO returns DBNull for an empty cell, which is mapped to Nothing, so callers only need
        ' to test for Nothing.
        If IsDBNull(DirectAccess) Then DirectAccess = Nothing
        Rng = Nothing : BkObj = Nothing
        Exit Function
' Any runtime error lands here. The message is shown, open ADO objects are closed, and Nothing is
' returned.
L0:     MsgBox(Err.Description) : Err.Clear()
        If rst IsNot Nothing AndAlso rst.State > 0 Then rst.Close()
        If Conn IsNot Nothing AndAlso Conn.State > 0 Then Conn.Close()
        rst = Nothing : Conn = Nothing : DirectAccess = Nothing : BkObj = Nothing
    End Function
    ''' <summary>
    ''' Sets the current user's AccessVBOM value for this Excel version to 1, the "trust access to
    ''' the VBA project object model" option, and only writes it when it reads as 0 or is missing.
    ''' </summary>
    Public Sub EnableVBA()
        Dim s As String = "HKEY_CURRENT_USER\Software\Microsoft\Office\" & xlApp.Version.ToString & "\Excel\Security"
        If CInt(My.Computer.Registry.GetValue(s, "AccessVBOM", 0)) = 0 Then
            My.Computer.Registry.SetValue(s, "AccessVBOM", 1, Microsoft.Win32.RegistryValueKind.DWord)
        End If
    End Sub
    Public Sub DelLink(Optional Wb As Microsoft.Office.Interop.Excel.Workbook = Nothing)
        If Wb Is Nothing Then Wb = xlApp.ActiveWorkbook
        ' LinkSources returns Nothing when the workbook has no links to other workbooks. Otherwise
        ' it returns an array that starts at index 1, which is why the loop starts at 1.
        Dim s = Wb.LinkSources(Microsoft.Office.Interop.Excel.XlLinkType.xlLinkTypeExcelLinks)
        If Not s Is Nothing Then
            Dim j As UShort
            For j = 1 To UBound(s)
                ' Breaking a link turns the formulas that use it into their current values.
                Wb.BreakLink(s(j), Microsoft.Office.Interop.Excel.XlLinkType.xlLinkTypeExcelLinks)
            Next
            s = Nothing
        End If
        Wb = Nothing
    End Sub
    Public Function GetColName(intcol As UInt16) As String
        ' The last letter comes from the remainder and the letters before it from the quotient. E.g.
        ' 28 becomes 27, giving GetColName(1) & Chr(66) = "AB", and 703 gives "AAA".
        intcol -= 1 : GetColName = If(intcol \ 26 > 0, GetColName(intcol \ 26), "") & Chr(65 + intcol Mod 26)
    End Function
    ''' <summary>
    ''' Opens FileN in an Excel instance that is already running, which need not be xlApp. If that
    ''' fails, for instance because none is running, GetObject(FileN) binds the file through COM. A
    ''' workbook opened in a running instance gets its window hidden unless itVisible is set.
    ''' </summary>
    Public Function GetExcel(FileN As String, Optional itVisible As Boolean = False) As Microsoft.Office.Interop.Excel.Workbook
        Dim errFlag As Boolean
        Try
            GetExcel = CType(GetObject(, "Excel.Application"), Microsoft.Office.Interop.Excel.Application).Workbooks.Open(FileN)
        Catch ex As Exception
            errFlag = True : GetExcel = GetObject(FileN)
        End Try
        With GetExcel
            If itVisible Then
                ' Both assignments after Then depend on errFlag, so only a workbook bound through
                ' GetObject has its application and window made visible.
                If errFlag Then .Application.Visible = True : .Windows(1).Visible = True
            Else
                If Not errFlag Then .Windows(1).Visible = False
            End If
        End With
    End Function
    ''' <summary>
    ''' Looks for PicName.jpg, then PicName.bmp, in picPath, which defaults to the folder of Rng's
    ''' workbook. It clears the merged target area and inserts the picture under PicName, or under
    ''' newName when one is given. It returns True only when a picture was inserted. An unsaved
    ''' workbook has no path, so nothing happens, no message is shown and the result is False.
    ''' </summary>
    Public Function InsertPic(PicName As String, Rng As Microsoft.Office.Interop.Excel.Range, Optional picPath As String = "", Optional newName As String = "", Optional SizeCtrl As Integer = 0, Optional PSW As String = "") As Boolean
        Dim FileN As String
        Dim ImgR As Single, ImgC As Single, ImgTime As Single, w As Boolean
        PicName = Trim(PicName)
        If PicName <> "" Then
            If picPath = "" Then picPath = Rng.Parent.Parent.Path
            If picPath <> "" Then
                If Right(picPath, 1) <> "\" Then picPath = picPath & "\"
                FileN = picPath & PicName & ".jpg"
                If Not File.Exists(FileN) Then
                    FileN = picPath & PicName & ".bmp"
                End If
                If File.Exists(FileN) Then
                    Rng = Rng.MergeArea
                    ' A protected sheet is unprotected with PSW for the insert and protected again
                    ' afterwards with drawing objects locked.
                    If PSW > "" Then Rng.Parent.unprotect(PSW)
                    ' Events are off during ClearContents so Change handlers on the sheet do not
                    ' fire. They are switched back on only if they were on before.
                    w = xlApp.EnableEvents : If w Then xlApp.EnableEvents = False
                    Rng.ClearContents() : If w Then xlApp.EnableEvents = True
                    If newName <> "" Then PicName = newName
                    ' SizeCtrl 0 stretches the picture to fill the cell minus a one-point margin.
                    ' Any other value keeps the picture's own size, shrinks it only when too big,
                    ' and centres it.
                    If SizeCtrl = 0 Then
                        Rng.Parent.Shapes.AddPicture(FileN, 1, 1, Rng.Left + 1, Rng.Top + 1, Rng.Width - 2, Rng.Height - 2).name = PicName
                    Else
                        Rng.Parent.Shapes.AddPicture(FileN, 1, 1, Rng.Left + 1, Rng.Top + 1, -1, -1).name = PicName '会自动使用图片宽度
                        With Rng.Parent.Shapes(PicName)
                            ' Scales by the larger overflow ratio. E.g. a 300×200 picture in a
                            ' 102×52 cell gives ImgR 4 and ImgC 3, so the height becomes 50 and,
                            ' with the aspect ratio locked, the width becomes 75.
                            ImgR = .Height / (Rng.Height - 2) : ImgC = .Width / (Rng.Width - 2)
                            If ImgR > 1 Or ImgC > 1 Then
                                ImgTime = ImgR : If ImgTime < ImgC Then ImgTime = ImgC
                                .LockAspectRatio = 1 : .Height = .Height / ImgTime
                            End If
                            .Top = (Rng.Height - .Height) / 2 + Rng.Top
                            .Left = (Rng.Width - .Width) / 2 + Rng.Left
                        End With
                    End If
                    If PSW > "" Then Rng.Parent.Protect(Password:=PSW, DrawingObjects:=True, Contents:=True, Scenarios:=True, AllowFormattingCells:=True)
                    InsertPic = True
                Else
                    MsgBox(PicName & " 图片文件找不到！请检查名称是否正确？" & vbLf & vbLf & "或检查在 " & picPath & " 下是否存在： " & PicName & ".jpg 或 " & PicName & ".bmp", MsgBoxStyle.Question, "文件不存在")
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Closes BkObj without any prompt and drops its changes by marking it Saved first. When it is
    ''' the only workbook in its application, that application is quit instead. The events and
    ''' alerts settings of xlApp are restored afterwards.
    ''' </summary>
    Public Sub ReleaseObj(BkObj As Microsoft.Office.Interop.Excel.Workbook)
        Dim w As Boolean = xlApp.EnableEvents, bk = xlApp.DisplayAlerts
        If BkObj IsNot Nothing Then
            xlApp.EnableEvents = False : xlApp.DisplayAlerts = False : BkObj.Saved = True
            If BkObj.Parent.Workbooks.Count = 1 Then
                'Quit() 对于已前打开 Xlam 事件会触发，但Xlam不会被关闭。(加载项Xlam先开启为后开)  BkObj.close 对于已前已打开 Xlam 有时不能关闭，不知道是不是延时造成的
                BkObj.Parent.Quit() '代码中最后赋值后企图加的延时无作用，依然关闭当前所有EXCEL进程，XLAM最后运行的才会提示，其它运行中还是能正常关闭
                '加载项Xlam后开启，Quit()后却提示保存
            Else
                BkObj.Close()
            End If
            BkObj = Nothing : xlApp.DisplayAlerts = bk : xlApp.EnableEvents = w
        End If
    End Sub
    ''' <summary>
    ''' Returns, across the areas of Rng, the smallest first row (What 0), the smallest first column
    ''' (What 1), the largest last row (What 2) or the largest last column (any other value). With
    ''' Used, the range is first cut to the sheet's UsedRange.
    ''' </summary>
    Public Function RngBorder(Rng As Microsoft.Office.Interop.Excel.Range, Optional What As Integer = 0, Optional Used As Boolean = True) As UInteger   '可用UsedRange交集处理超大数据区域
        Dim RngsObj As Microsoft.Office.Interop.Excel.Range
        Dim sQ As UInteger, sB As UInteger
        If Used Then Rng = xlApp.Intersect(Rng, Rng.Parent.UsedRange)
        For Each RngsObj In Rng.Areas
            Select Case What
                Case 0
                    sB = RngsObj.Row
                Case 1
                    sB = RngsObj.Column
                Case 2
                    sB = RngsObj.Row + RngsObj.Rows.Count - 1
                Case Else
                    sB = RngsObj.Column + RngsObj.Columns.Count - 1
            End Select
            ' sQ 0 means no value yet, which works because rows and columns start at 1. E.g. areas
            ' A2:B5 and D8:D9 with What 2 give 5, then 9, and the result is 9.
            If sQ = 0 Then
                sQ = sB
            ElseIf What < 2 Then
                If sQ > sB Then sQ = sB
            Else
                If sQ < sB Then sQ = sB
            End If
        Next
        RngsObj = Nothing : Return sQ
    End Function
    Public Function RngFormula(Rng As Microsoft.Office.Interop.Excel.Range) As Integer
        '如果一部分有公式一部分无公式则 HasFormula = Nothing 返回2
        Dim a = Rng.HasFormula
        If IsDBNull(a) Then
            RngFormula = 2
        Else
            ' HasFormula is a Boolean here, and VB's True is -1, so negating it gives 1 for all
            ' formulas and 0 for none.
            RngFormula = -a
        End If
    End Function
    ''' <summary>
    ''' Returns the last non-blank row (What 0) or column (any other value) within Rng. Each area is
    ''' scanned from its end with CountA. The result is 0 when everything is blank. Sht defaults to
    ''' the active sheet and Rng to its UsedRange. Errors are ignored.
    ''' </summary>
    Public Function MaxNoBlank(Optional Sht As Microsoft.Office.Interop.Excel.Worksheet = Nothing, Optional Rng As Microsoft.Office.Interop.Excel.Range = Nothing, Optional What As Integer = 0) As Long
        On Error Resume Next
        Dim RngsObj As Microsoft.Office.Interop.Excel.Range, iEnd As Long, iCount As Long, j As Long
        If Sht Is Nothing Then Sht = xlApp.ActiveSheet
        If Rng Is Nothing Then
            Rng = Sht.UsedRange
        ElseIf Rng.Address = Rng.Parent.Cells.Address Then  '如果是全表，也用已用区域处理
            Rng = Rng.Parent.UsedRange
        ElseIf Rng.Address = Rng.EntireRow.Address Or Rng.Address = Rng.EntireColumn.Address Then '如果整行或整列，也用重叠区域处理
            Rng = xlApp.Intersect(Rng, Rng.Parent.UsedRange)
            If Err.Number Then   '跨表TAB 名含空格错误
                Err.Clear() : Return 0
            End If
        End If
        If What = 0 Then
            For Each RngsObj In Rng.Areas
                iCount = RngsObj.Rows.Count : iEnd = RngsObj.Row
                For j = iCount To 1 Step -1
                    If xlApp.WorksheetFunction.CountA(RngsObj.Rows(j)) <> 0 Then
                        ' Converts the offset inside the area to a sheet number. E.g. an area
                        ' starting at row 5 whose seventh row is the last filled one gives 5 + 7 −
                        ' 1 = 11.
                        If MaxNoBlank < iEnd + j - 1 Then MaxNoBlank = iEnd + j - 1
                        Exit For
                    End If
                Next
            Next
        Else
            For Each RngsObj In Rng.Areas
                iCount = RngsObj.Columns.Count : iEnd = RngsObj.Column
                For j = iCount To 1 Step -1
                    If xlApp.WorksheetFunction.CountA(RngsObj.Columns(j)) <> 0 Then
                        If MaxNoBlank < iEnd + j - 1 Then MaxNoBlank = iEnd + j - 1
                        Exit For
                    End If
                Next
            Next
        End If
        RngsObj = Nothing
    End Function
    ''' <summary>
    ''' With ClearConstants, every area is cleared of all contents, formulas included. Without it,
    ''' only formula cells are cleared, except that a single cell is cleared outright. With Color,
    ''' the font is set to colour index 1 and the fill is removed. Errors are ignored, such as
    ''' SpecialCells finding no formulas.
    ''' </summary>
    Public Sub myClear(RngObj As Microsoft.Office.Interop.Excel.Range, Optional ClearConstants As Boolean = True, Optional Color As Boolean = True)
        On Error Resume Next
        Dim myRng As Microsoft.Office.Interop.Excel.Range, i As Microsoft.Office.Interop.Excel.Range
        myRng = RngObj
        If ClearConstants Then
            For Each i In myRng.Areas
                i.ClearContents()
            Next
        ElseIf myRng.Address = myRng.Cells(1, 1).Address Then
            myRng.ClearContents()
        Else
            For Each i In myRng.Areas
                i.SpecialCells(Microsoft.Office.Interop.Excel.XlCellType.xlCellTypeFormulas).ClearContents()
            Next
        End If
        If Color Then
            With myRng.Font
                .ColorIndex = 1
            End With
            With myRng.Interior
                .ColorIndex = Microsoft.Office.Interop.Excel.XlColorIndex.xlColorIndexNone
            End With
        End If
        myRng = Nothing
    End Sub
    Public Function ShowPinYin(Rng As Microsoft.Office.Interop.Excel.Range) As Boolean
        Dim myText As String
        With Rng
            If Not .Phonetics.Visible Then .Phonetics.Visible = True
            myText = Trim(.Value) '源数据可以是公式
            If myText > "" Then '取汉字拼音首字符
                ' The result of PinYin becomes the phonetic text over the first two characters of
                ' the cell. True is returned only when the trimmed value is not empty.
                .Characters(1, 2).PhoneticCharacters = PinYin(myText, " ", 2, True) '填充滤空格
                ShowPinYin = True
            End If
        End With
    End Function
    ''' <summary>
    ''' Removes from Rng1 the cells it shares with Rng2. The result is an address string (reType 0)
    ''' or a Range (reType 1). When the two do not overlap, the result is "" or Nothing.
    ''' </summary>
    Public Function SubtractRng(Rng1 As Microsoft.Office.Interop.Excel.Range, Rng2 As Microsoft.Office.Interop.Excel.Range, Optional reType As Integer = 0)  '不保留相当行，保留不相当的行 Rng2 必需单行
        Dim newRng As Microsoft.Office.Interop.Excel.Range = Nothing, myRng As Microsoft.Office.Interop.Excel.Range, tagSht As Microsoft.Office.Interop.Excel.Worksheet = Nothing, oneRng As Microsoft.Office.Interop.Excel.Range, rowRng As Microsoft.Office.Interop.Excel.Range, sRng As Microsoft.Office.Interop.Excel.Range, xRng As Microsoft.Office.Interop.Excel.Range, tRng As Microsoft.Office.Interop.Excel.Range, i As Long, j As Long, myAddress As String
        On Error Resume Next
        If reType = 0 Then SubtractRng = "" Else SubtractRng = Nothing
        myRng = xlApp.Intersect(Rng1, Rng2)
        If myRng Is Nothing Then Return SubtractRng
        SubtractRng = Rng1.Address
        myAddress = myRng.Address
        tagSht = Rng1.Parent
        ' Fast path when the overlap equals one of Rng1's comma-separated areas. E.g.
        ' "$A$1:$B$2,$D$4" minus "$D$4" becomes ",$A$1:$B$2,", then "$A$1:$B$2,", and after the
        ' trailing comma is trimmed, "$A$1:$B$2".
        If InStr("," & SubtractRng & ",", "," & myAddress & ",") > 0 Then
            SubtractRng = Mid(Replace("," & SubtractRng & ",", "," & myAddress & ",", ","), 2)
            If InStr(SubtractRng, ",,") > 0 Then
                SubtractRng = Replace(SubtractRng, ",,", ",")
            ElseIf Right(SubtractRng, 1) = "," Then
                SubtractRng = Left(SubtractRng, Len(SubtractRng) - 1)
            Else
                SubtractRng = Mid(SubtractRng, 2)
            End If
        Else
            ' For each overlap area, the rows of Rng1 above it and below it are kept. Within the
            ' rows it spans, row pieces that miss it are kept whole, and pieces that touch it are
            ' kept cell by cell outside it. E.g. A1:C5 minus B3 keeps A1:C2, A4:C5, A3 and C3.
            For Each sRng In myRng.Areas
                newRng = Nothing
                i = RngBorder(Rng1)
                j = RngBorder(sRng)
                If i < j Then
                    newRng = xlApp.Intersect(Rng1, tagSht.Rows(i & ":" & j - 1))
                End If
                i = RngBorder(Rng1, 2)
                j = RngBorder(sRng, 2)
                If i > j Then
                    If newRng Is Nothing Then
                        newRng = xlApp.Intersect(Rng1, tagSht.Rows(j + 1 & ":" & i))
                    Else
                        newRng = xlApp.Union(newRng, xlApp.Intersect(Rng1, tagSht.Rows(j + 1 & ":" & i)))
                    End If
                End If
                '左右方向
                xRng = xlApp.Intersect(Rng1, sRng.EntireRow)
                If xRng.Address <> sRng.Address Then
                    For Each oneRng In xRng.Areas
                        For Each rowRng In oneRng.Rows
                            If xlApp.Intersect(rowRng, sRng) Is Nothing Then
                                If newRng Is Nothing Then
                                    newRng = rowRng
                                Else
                                    newRng = xlApp.Union(newRng, rowRng)
                                End If
                            Else
                                For Each tRng In tagSht.Range(rowRng.Address)
                                    If xlApp.Intersect(tRng, sRng) Is Nothing Then
                                        If newRng Is Nothing Then
                                            newRng = tRng
                                        Else
                                            newRng = xlApp.Union(newRng, tRng)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                End If
                ' The remainder becomes Rng1, so each following overlap area is cut from what the
                ' earlier ones left.
                Rng1 = newRng
            Next
            SubtractRng = newRng.Address
        End If
        If reType = 1 Then SubtractRng = tagSht.Range(SubtractRng)
        myRng = Nothing : newRng = Nothing : oneRng = Nothing : rowRng = Nothing : tagSht = Nothing
        xRng = Nothing : tRng = Nothing : sRng = Nothing
    End Function
    ''' <summary>
    ''' Registers each folder in tagPath as a trusted location for AppName under the current user's
    ''' Office key. A trailing backslash is removed from each entry, which changes the caller's
    ''' array. A UNC path switches on AllowNetworkLocations. A folder that is already listed, or
    ''' that lies under a listed folder allowing subfolders, is not added again. Errors are ignored.
    ''' </summary>
    Public Sub TrustedLoc(AppName As String, tagPath() As String, Optional AllowSubfolders As Boolean = False)
        On Error Resume Next
        Dim myTrustedLoc As String, locFlag As String, RetValue As String, locKey As String, j As UShort, i As Integer, EmptYn As Boolean, iValue As Integer, iSecurity As Integer, w As Boolean
        Dim Hiv As String, RegKey As Microsoft.Win32.RegistryKey, myKey() As String
        For i = 0 To UBound(tagPath)
            locFlag = tagPath(i)
            If Right(locFlag, 1) = "\" Then tagPath(i) = Left(locFlag, Len(locFlag) - 1) '去除根目录
            If Left(locFlag, 2) = "\\" Then w = True
        Next
        iSecurity = xlApp.AutomationSecurity
        xlApp.AutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityLow  '禁用宏状态下，写入被禁用
        Hiv = "HKEY_CURRENT_USER"
        myTrustedLoc = "Software\Microsoft\Office\" & xlApp.Version & "\Access\Security\Trusted Locations\"
        ' E.g. AppName "Excel" turns the key into …\Excel\Security\Trusted Locations\.
        If AppName <> "Access" Then myTrustedLoc = Replace(myTrustedLoc, "Access", AppName)    '有优先次序
        If w Then
            If My.Computer.Registry.GetValue(Hiv & "\" & myTrustedLoc, "AllowNetworkLocations", Nothing) <> 1 Then
                My.Computer.Registry.SetValue(Hiv & "\" & myTrustedLoc, "AllowNetworkLocations", 1)
            End If
        End If
        RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(myTrustedLoc) '取子目录
        If RegKey IsNot Nothing Then
            For j = 0 To UBound(tagPath)
                ' Subkey names are read again for each folder, so a Location key written for an
                ' earlier folder is counted when picking the next free number.
                myKey = RegKey.GetSubKeyNames()
                EmptYn = False : i = 0 : iValue = -1 : locFlag = tagPath(j)
                For Each RConfig In myKey
                    ' Picks the lowest unused LocationN number. E.g. existing Location0, Location1
                    ' and Location3 give 2, and if Location0 to Location2 all exist, the count 3
                    ' is used instead.
                    If iValue = -1 Then If Not myKey.Contains("Location" & i, StringComparer.OrdinalIgnoreCase) Then iValue = i
                    locKey = Hiv & "\" & myTrustedLoc & "\" & RConfig '先取 Config 再取 Path
                    RetValue = ""
                    RetValue = UCase(My.Computer.Registry.GetValue(locKey, "Path", Nothing))
                    If RetValue > "" Then
                        If Right(RetValue, 1) = "\" Then RetValue = Left(RetValue, Len(RetValue) - 1)
                        ' Both paths are compared upper-cased and without a trailing backslash.
                        If UCase(locFlag) = RetValue Then
                            EmptYn = True
                            If AllowSubfolders Then
                                If My.Computer.Registry.GetValue(locKey, "AllowSubfolders", Nothing) <> 1 Then My.Computer.Registry.SetValue(locKey, "AllowSubfolders", 1)
                            End If
                            Exit For
                        End If
                        ' A folder whose path begins with an already-listed folder plus "\" counts
                        ' as trusted only when that entry allows subfolders.
                        If InStr(UCase(locFlag), RetValue & "\") = 1 Then
                            If My.Computer.Registry.GetValue(locKey, "AllowSubfolders", Nothing) = 1 Then EmptYn = True : Exit For
                        End If
                    End If
                    i += 1
                Next
                If EmptYn = False Then
                    If iValue = -1 Then iValue = i
                    locKey = Hiv & "\" & myTrustedLoc & "\Location" & iValue
                    My.Computer.Registry.SetValue(locKey, "Path", locFlag)
                    If AllowSubfolders Then My.Computer.Registry.SetValue(locKey, "AllowSubfolders", 1)
                End If
            Next
        End If
        RegKey = Nothing : myKey = Nothing
        xlApp.AutomationSecurity = iSecurity
    End Sub
    ''' <summary>
    ''' Copies ZipFile into Folder under a .zip name, so the Shell treats the package as a zip, then
    ''' extracts either the WhichFile item or all items. It returns 0 when the source is missing or
    ''' the copy fails, 1 when extraction fails, and 2 after extracting and deleting the copy.
    ''' </summary>
    Public Function UnZip(ZipFile As String, Folder As String, Optional WhichFile As String = "") As Integer
        Dim myFSO As Microsoft.VisualBasic.MyServices.FileSystemProxy = My.Computer.FileSystem
        If myFSO.FileExists(ZipFile) Then
            Dim objShell As Shell32.Shell = New Shell32.Shell, Tempfile As String
            Tempfile = My.Computer.FileSystem.CombinePath(Folder, Path.GetFileNameWithoutExtension(ZipFile) & ".zip")
            Try
                myFSO.CopyFile(ZipFile, Tempfile, True) : UnZip = 1
                '有时即使解压缩包嵌套也需要完全解压到一层
                Try
                    If WhichFile > "" Then
                        ' Option 20 combines 4 (no progress dialog) and 16 (answer yes to all), so
                        ' an existing file is replaced without asking.
                        objShell.NameSpace(Folder).CopyHere(objShell.NameSpace(Tempfile).Items().Item(WhichFile), 20)
                    Else
                        objShell.NameSpace(Folder).CopyHere(objShell.NameSpace(Tempfile).Items(), 20) '此处不能用ToWhich
                    End If
                    myFSO.DeleteFile(Tempfile) : UnZip = 2
                Catch ex As Exception
                    MsgBox(ex.Message & " | " & ex.ToString)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & " | " & ex.ToString)
            End Try
            objShell = Nothing : myFSO = Nothing
        End If
    End Function
    Public Sub WrapJustify(CellRng As Microsoft.Office.Interop.Excel.Range)
        CellRng.WrapText = True : CellRng.HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlLeft : CellRng.VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlTop
    End Sub
    ''' <summary>
    ''' Returns 0 when no workbook with FileN's file name is open, 1 when the open one has the same
    ''' full path (compared ignoring case), and 2 when it is another file with that name. CloseWhat
    ''' picks which case to close (1, 2, or 3 for either). SaveIt 1 saves, 2 closes through a
    ''' save-as dialog, 3 uses CloseBook's plain close, and anything else discards changes. The
    ''' return value describes the state before any closing.
    ''' </summary>
    Public Function XLOpenCheck(FileN As String, Optional CloseWhat As Integer = 0, Optional SaveIt As Integer = 0) As UInt16
        On Error Resume Next
        Dim myBookName As String, BkObj As Microsoft.Office.Interop.Excel.Workbook
        myBookName = Path.GetFileName(FileN)
        BkObj = xlApp.Workbooks(myBookName)
        If Err.Number Then
            Err.Clear() : BkObj = Nothing
        Else
            If StrComp(BkObj.FullName, FileN, CompareMethod.Text) = 0 Then
                XLOpenCheck = 1
            Else
                XLOpenCheck = 2
            End If
            If CloseWhat = XLOpenCheck Or CloseWhat = 3 Then
                If SaveIt = 1 Then
                    BkObj.Close(True)
                ElseIf SaveIt = 2 Then
                    CloseBook(myBookName, True)
                ElseIf SaveIt = 3 Then
                    CloseBook(myBookName)
                Else
                    BkObj.Close(False)
                End If
            End If
            BkObj = Nothing
        End If
    End Function
End Class
