' Groups unrelated helpers for a form-based application: hardware lookups through WMI, small
' string utilities, cursor confinement through user32, file and folder dialogs, and numeric input
' checks. The methods share no state, so they can be called in any order. Each dialog helper
' builds its own dialog and returns an empty value when the user cancels. The two validators show
' a warning message box themselves and only report pass or fail to the caller.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Management

Partial Public Class MyNormal

#Region "获取硬件信息"
    ''' <summary>
    ''' 获取硬件编码，可以获取CPU序列号，硬盘序列号，MAC地址
    ''' </summary>
    Public Function GetHardwareID(ByVal what As String) As String
        Dim sSpell, tStr As String
        Dim objManagementObject As ManagementObject
        Dim objMOC As ManagementObjectCollection
        sSpell = "SELECT * FROM Win32_"
        ' The tests ignore case and run in order, so any text containing "disk" picks the physical
        ' media serial number, even if it also contains "cpu". Anything matching neither word
        ' falls through to network adapters.
        If InStr(what, "disk", CompareMethod.Text) > 0 Then
            sSpell += "PhysicalMedia"
            tStr = "SerialNumber"
        ElseIf InStr(what, "cpu", CompareMethod.Text) > 0 Then
            sSpell += "Processor"
            tStr = "ProcessorId"
        Else
            sSpell += "NetworkAdapterConfiguration"
            If InStr(what, "MAC", CompareMethod.Text) > 0 Then
                tStr = "MACAddress"
            Else
                tStr = "IpAddress"
            End If
        End If
        Dim myM As New ManagementObjectSearcher(sSpell)
        objMOC = myM.Get()
        ' The parameter is reused to hold the result, so an empty string is returned when no
        ' object yields a value.
        what = ""
        For Each objManagementObject In objMOC
            ' Network adapters count only when IPEnabled is true; disk and processor rows are
            ' always read.
            If InStr(sSpell, "NetworkAdapter", CompareMethod.Text) = 0 OrElse CBool(objManagementObject("IPEnabled")) Then
                If tStr = "IpAddress" Then
                    ' IpAddress holds an array of addresses, and only the first element is kept.
                    what = Trim(objManagementObject(tStr)(0))
                Else
                    what = Trim(objManagementObject(tStr))
                End If
                ' The loop stops at the first non-empty value, so with several disks or adapters
                ' only the first usable one is returned.
                If what > "" Then Exit For
            End If
        Next
        objMOC.Dispose()
        objMOC = Nothing
        myM.Dispose()
        myM = Nothing
        Return what
    End Function

    ''' <summary>
    ''' 获取电脑名字
    ''' </summary>
    Public Function GetUserID() As String
        Dim objWMIService As Object
        Dim objItems As Object
        Dim objItem As Object
        Dim cpuID As String
        objWMIService = GetObject("winmgmts:\\.\root\cimv2")
        objItems = objWMIService.ExecQuery("Select * from Win32_Processor")
        For Each objItem In objItems
            cpuID = objItem.ProcessorId
            Exit For
        Next
        ' The result comes only from the Computername environment variable, not from the WMI query
        ' above.
        GetUserID = Environ("Computername")
        objItems = Nothing
    End Function

#End Region


#Region "字符串处理"
    ''' <param name="SourceStr"> 必选参数。String 类型。要插入或者删除子字符串的字符串。</param>
    ''' <param name="TagStr">必选参数。String 类型。需插入或者删除的子字符串。</param>
    ''' <param name="Append">必选参数。Boolean 类型。插入标识（True）或者删除标识（False）。</param>
    ''' <returns>String 类型。</returns>
    Public Function MyString(ByVal SourceStr As String, ByVal TagStr As String, ByVal Append As Boolean) As String

        ' SourceStr is a dash-delimited list such as "-a-b-". Each tag sits between dashes, so
        ' searching for "-tag-" matches whole tags only.
        If Append Then	        '  指定插入 TagStr 子字符串
            If InStr(SourceStr, "-" & TagStr & "-") > 0 Then
                '  如果已经存在该字符，则返回原值
                Return SourceStr
            ElseIf SourceStr > "" Then
                '   否则添加子字符串，并最后返回
                SourceStr &= TagStr + "-"
                ' This relies on the existing trailing dash: "-a-" plus tag b gives "-a-b-".
                Return SourceStr
            Else
                '  假如原值为空字符串，则返回插入值
                Return "-" & TagStr & "-"
            End If
        Else                     '  否则删除TagStr子字符串
            '  将 source 中特定的连续的多个子字符串替换为自己的值，以实现删除操作
            SourceStr = Replace(SourceStr, "-" & TagStr & "-", "-")
            ' Removing the only tag from "-a-" leaves a single dash, which becomes the empty list.
            If SourceStr = "-" Then
                '  如果表达式 source 完全被删除，则返回空字符串("")
                SourceStr = ""                        '  删除子字符串之后，如果没有剩余的字符串，则返回空字符串("")
            End If
            Return SourceStr
        End If
    End Function

    ''' <summary>
    ''' 获取字符串的开头小数或者整数
    ''' </summary>
    Public Function MyVal(ByVal s As String) As Double
        Dim c As Char
        ' The Int16 counter limits this loop to strings of at most 32767 characters.
        For i As Int16 = 1 To s.Length
            c = Mid(s, i, 1)  '  从这开始遍历到每个位置上是否有东西
            ' Dots are kept so decimals survive, and Val later stops at a second dot. For "3.5kg",
            ' 'k' at position 4 cuts the text to "3.5", giving 3.5. "123.22.22" gives 123.22.
            If Not IsNumeric(c) AndAlso Asc(c) <> 46 Then '防止出现123.22.22的情况
                s = Left(s, i - 1)   '  如果去掉后有东西，取其左边（没东西的部分）
                Exit For  '  遇到不为数字则中止
            End If
        Next
        Return Val(s)
    End Function

#End Region


    ''鼠标控件
#Region "鼠标控制"
    ''' <summary>
    ''' 锁定鼠标在当前窗口
    ''' </summary>
    Public Sub MouseInForm(Optional ByVal frm As System.Windows.Forms.Form = Nothing)
        If frm Is Nothing Then
            ' Passing a zero pointer to ClipCursor removes any cursor restriction.
            ClipCursorBynum(0)
        Else
            Dim mRECT As RECT
            ' Half the difference between outer and client width is trimmed from each side and the
            ' bottom; the title bar is in the rest of the height, above the client area. Width 816
            ' with client 800 gives 8. The Double result is rounded when stored in an Integer.
            Dim BoderW As Integer = (frm.Width - frm.ClientSize.Width) / 2
            ' The rectangle is built in screen coordinates from the form's outer bounds, pulled
            ' inward by the border width.
            mRECT.Left = frm.Left + BoderW
            mRECT.Right = frm.Right - BoderW
            mRECT.Bottom = frm.Bottom - BoderW
            mRECT.Top = mRECT.Bottom - frm.ClientSize.Height
            ClipCursor(mRECT)
        End If
    End Sub
    ' user32的ClipCursor：以矩形限制鼠标；ClipCursorBynum(0)解除限制
    Private Declare Function ClipCursor Lib "user32" (ByRef lpRect As RECT) As Boolean
    ''' <summary>
    ''' This second declaration of the same user32 entry point takes a raw pointer, so zero can be
    ''' passed to release the cursor.
    ''' </summary>
    Private Declare Function ClipCursorBynum Lib "user32" Alias "ClipCursor" (ByVal lpRect As IntPtr) As Boolean
    ' 定义矩形结构
    Public Structure RECT
        ''' <summary>
        ''' The fields follow the Win32 RECT order (left, top, right, bottom) so the structure can
        ''' be passed by reference to ClipCursor.
        ''' </summary>
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

#End Region


#Region "对话框"
    ''' <summary>
    ''' 选择文件夹
    ''' </summary>
    Public Function MyFolderDialog(ByVal description As String, Optional ByVal initPath As String = "", Optional ByVal newFolder As Boolean = False) As String
        Dim folderDlg As New FolderBrowserDialog()
        Dim selectedPath As String = ""
        With folderDlg
            ' The description and start folder are set only when non-empty, so the dialog defaults
            ' stay otherwise. Cancelling returns "".
            If description > "" Then .Description = description
            .ShowNewFolderButton = newFolder
            If initPath > "" Then .SelectedPath = initPath
            If .ShowDialog() = DialogResult.OK Then selectedPath = .SelectedPath
        End With
        Return selectedPath
    End Function

    ''' <summary>
    ''' 打开文件对话框，多选时返回文件名数组
    ''' </summary>
    Public Function myOpenFlDialog(Optional ByVal InitlPath As String = "", Optional ByVal MatchFile As String = "", Optional ByVal TitleStr As String = "", Optional ByVal FilterClass As UShort = 0, Optional ByVal FilterIndex As Integer = 1, Optional ByVal MSelect As Boolean = False) As Object
        ' The return type is Object because the result is Nothing on cancel, a String for single
        ' selection, or a String array when MSelect is true.
        Dim result As Object = Nothing
        Dim openDlg As New OpenFileDialog()
        ' FilterClass picks the filter set: 0 Excel, 1 images, 2 mixed documents, 3 Access, and
        ' any other value drawings plus documents.
        Select Case FilterClass
            Case 0
                openDlg.Filter = "Excel 工作薄 (*.xlsx)|*.xlsx|Excel 启用宏的工作薄 (*.xlsm)|*.xlsm|Excel 启用宏的模板 (*.xltm)|*.xltm|所有文件 (*.*)|*.*"
            Case 1
                openDlg.Filter = "JPG 图片 (*.jpg)|*.jpg|BMP 图片 (*.bmp)|*.bmp|所有文件 (*.*)|*.*"
            Case 2
                openDlg.Filter = "Word 文档(*.docx;*.doc;*.docm)|*.docx;*.doc;*.docm|Excel 文件(*.xlsx;*.xls;*.xlsm)|*.xlsx;*.xls;*.xlsm|PDF 文件(*.pdf)|*.pdf|图像 文件(*.jpg;*.bmp)|*.jpg;*.bmp|所有文件(*.*)|*.*"
            Case 3
                openDlg.Filter = "Microsoft Access (*.accdb)|*.accdb|所有文件 (*.*)|*.*"
            Case Else
                openDlg.Filter = "图形 (*.dwg)|*.dwg| Word 文档(*.docx;*.doc;*.docm)|*.docx;*.doc;*.docm|Excel 文件(*.xlsx;*.xls;*.xlsm)|*.xlsx;*.xls;*.xlsm|PDF 文件(*.pdf)|*.pdf|所有文件(*.*)|*.*"
        End Select
        With openDlg
            ' A path that is not an existing folder is treated as a file path: its name becomes
            ' the suggested file, unless one was given, and its parent becomes the start folder.
            If InitlPath > "" AndAlso Not Directory.Exists(InitlPath) Then
                If MatchFile = "" Then MatchFile = My.Computer.FileSystem.GetName(InitlPath)
                InitlPath = My.Computer.FileSystem.GetParentPath(InitlPath)
            End If
            .InitialDirectory = InitlPath
            .FileName = MatchFile
            If FilterIndex > 0 Then
                ' A suggested name without an extension gets the extension of the filter at
                ' FilterIndex, which is 1-based. FilterClass 0 with index 2 turns "report" into
                ' "report.xlsm". Indexes past the list, such as "all files", add nothing.
                If MatchFile > "" AndAlso Not Path.HasExtension(MatchFile) Then
                    Dim extList() As String = {}
                    If FilterClass = 0 Then
                        If FilterIndex < 4 Then
                            extList = {".xlsx", ".xlsm", ".xltm"}
                            .FileName &= extList(FilterIndex - 1)
                        End If
                    ElseIf FilterClass = 1 Then
                        If FilterIndex < 3 Then
                            extList = {".jpg", ".bmp"}
                            .FileName &= extList(FilterIndex - 1)
                        End If
                    ElseIf FilterClass = 2 Then
                        If FilterIndex < 4 Then
                            ' In the mixed set, the second entry is the Excel group, so index 2
                            ' adds ".xlsx".
                            extList = {".docx", ".xlsx", ".pdf"}
                            .FileName &= extList(FilterIndex - 1)
                        End If
                    Else
                        If FilterIndex < 2 Then
                            extList = {If(FilterClass = 3, ".accdb", ".dwg")}
                            .FileName &= extList(FilterIndex - 1)
                        End If
                    End If
                    extList = Nothing
                End If
                ' An index of zero or less leaves the dialog's own default filter selected.
                .FilterIndex = FilterIndex
            End If
            .Title = TitleStr
            .Multiselect = MSelect
            .RestoreDirectory = False
            If .ShowDialog() = DialogResult.OK Then
                If Not MSelect Then
                    result = .FileName
                Else
                    result = .FileNames
                End If
            End If
        End With
        openDlg = Nothing
        Return result
    End Function

    ''' <summary>
    ''' 保存文件对话框
    ''' </summary>
    Public Function mySaveFlDialog(Optional ByVal InitlFlN As String = "", Optional ByVal MatchFile As String = "", Optional ByVal TitleStr As String = "", Optional ByVal FiltIndx As Integer = 1) As String
        Dim result As String
        Dim initDir As String = ""
        Dim saveDlg As New SaveFileDialog()
        ' Only the Excel filter set is offered, so FiltIndx 1 to 3 selects xlsx, xlsm or xltm and
        ' 4 selects all files.
        saveDlg.Filter = "Excel 工作薄 (*.xlsx)|*.xlsx|Excel 启用宏的工作薄 (*.xlsm)|*.xlsm|Excel 启用宏的模板 (*.xltm)|*.xltm|所有文件 (*.*)|*.*"
        result = ""
        With saveDlg
            If InitlFlN > "" Then
                ' An existing folder is used as the start directory. Otherwise the value is split
                ' into its directory and file name, the latter used only when MatchFile is empty.
                If Directory.Exists(InitlFlN) Then
                    initDir = InitlFlN
                Else
                    initDir = Path.GetDirectoryName(InitlFlN)
                    If MatchFile = "" Then MatchFile = GetName(InitlFlN)
                End If
            End If
            ' A trailing backslash is added to a non-empty start directory, so "C:\Data" becomes
            ' "C:\Data\".
            If initDir > "" And Right(initDir, 1) <> "\" Then initDir &= "\"
            .InitialDirectory = initDir
            .FileName = MatchFile
            If TitleStr > "" Then .Title = TitleStr
            If FiltIndx > 0 Then .FilterIndex = FiltIndx
            .RestoreDirectory = False
            If .ShowDialog() = DialogResult.OK Then result = .FileName
        End With
        Return result
    End Function

#End Region


#Region "数值验证"
    ''' <summary>
    ''' 验证是否为正整数，或者仅一位非零小数的正数
    ''' </summary>
    Public Function VerifyNum(ByVal dia As Object) As Boolean
        ' Strings are trimmed first, so surrounding spaces do not count as extra characters after
        ' the dot.
        If dia.GetType().ToString() = "System.String" Then dia = Trim(dia)
        Dim isWrong As Boolean
        If Not IsNumeric(dia) Then
            isWrong = True
        ElseIf Val(dia) <= 0 Then
            isWrong = True
        ElseIf InStr(dia, ".") > 0 Then
            ' Only the text after the first dot is checked: "2.5" passes, while "2.50" (two
            ' digits) and "2.0" (zero digit) fail. "0.5" passes because its value is positive.
            dia = Mid(dia, InStr(dia, ".") + 1)
            If Len(dia) > 1 OrElse dia = "0" Then isWrong = True
        End If
        If isWrong Then
            MsgBox("警告：只能输入正整数、或者仅一位非零小数的正数！", MsgBoxStyle.Exclamation, "数值错误")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' 验证是否为正整数
    ''' </summary>
    Public Function VerifyPINT(ByVal oneValue As Object) As Boolean
        If oneValue.GetType().ToString() = "System.String" Then oneValue = Trim(oneValue)
        ' The text form of Int(value) must equal the input, so "5" passes, while "5.0" and "05"
        ' both fail because Int gives "5".
        If Not IsNumeric(oneValue) OrElse Val(oneValue) <= 0 OrElse StrComp(Int(oneValue), oneValue, CompareMethod.Text) <> 0 Then
            MsgBox("警告：只能输入正整数！", MsgBoxStyle.Exclamation, "数值错误")
            Return False
        Else
            Return True
        End If
    End Function

#End Region

    Public Delegate Function MyDelegate(ByVal hwnd As Integer, ByRef lParam As ArrayList) As Boolean

End Class
