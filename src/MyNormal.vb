' Groups independent helpers: nested directory creation, value trimming, Chinese-to-pinyin
' conversion, rounding to a multiple, mapping between local paths and this computer's share paths,
' array and string reshaping, and reading a tyre size. Only the pinyin code keeps state. PY_DB and
' PY_Index persist between calls, and PinYin reloads them from the embedded PinYin.txt whenever
' the requested tone style differs from the one loaded. LoadToneNumbers builds on LoadToneMarks,
' rewriting the loaded tone marks as digits.
Partial Public Class MyNormal
	Private PY_Index() As Integer
	Private PY_DB(71, 93) As String
	Public Sub MultiLevelDir(ByVal dirPath As String)
		'将可能的多级路径分解成单级路径,一级一级创建，以字符"\"隔开多级路径
		Dim strPath As String
		Dim nMLDIR As Integer
		Dim strDirArr() As String
		Dim nDArr As Integer
		' For "\\server\share\a" the prefix "\\server\" is kept and "share" then "a" are walked;
		' for "C:\a" the prefix is empty, so "C:\" then "C:\a\" are checked in turn. Empty parts
		' from doubled or trailing backslashes are skipped.
		If Left(dirPath, 2) = "\\" Then '如果在UNC中带路径，需先找到绝对UNC路径
			nMLDIR = InStr(3, dirPath, "\")
			strPath = Mid(dirPath, nMLDIR + 1)
			dirPath = Left(dirPath, nMLDIR)
		Else
			strPath = dirPath
			dirPath = ""
		End If
		strDirArr = Split(strPath, "\")
		For nDArr = 0 To UBound(strDirArr)
			strPath = strDirArr(nDArr)
			If strPath > "" Then
				dirPath = dirPath + strPath + "\"
				If Not My.Computer.FileSystem.DirectoryExists(dirPath) Then
					My.Computer.FileSystem.CreateDirectory(dirPath)
				End If
			End If
		Next
		strDirArr = Nothing
	End Sub
	Public Function OptiValue(ByVal oneValue As Object, Optional MidSpc As Boolean = False)
		Dim newValue
		newValue = oneValue
		' Numeric values pass unchanged, so the numeric string " 12 " keeps its spaces.
		If Not IsError(oneValue) And Not IsNumeric(oneValue) Then '如果只是变量错误，不处理
			newValue = Trim(oneValue)
			If MidSpc Then
				newValue = Replace(newValue, " ", "")
			End If
		End If
		OptiValue = newValue
	End Function
	Public Function PinYin(ByVal TXT As Object, ByVal Delimiter As String, ByVal Tpy As Byte, Optional ByVal FirU As Boolean = False) As String
		'TXT:需要转换的汉字;Delimiter:分隔符;Tpy:1=数字声调,2=无声调,3=首字母,4=音标声调(ā/á/ǎ/à);FirU=首字母大写
		Dim strWord As String
		Dim o As Integer, y As Long, x As Long
		Dim n As Byte, Tmp As String = "", Tmp1 As String = ""
		On Error Resume Next
		TXT = Trim(TXT)
		PinYin = ""
		If TXT = "" Then
			Exit Function
		End If
		' PY_DB(71, 93) holds row 16, column 1 of the file; comparing it with the marked text and
		' with its numbered form "a1" tells which table is loaded, so a reload happens only when
		' the style changes.
		If PY_DB(71, 93) <> "ā/á/ǎ/à" And Tpy = 4 Then '如果没有赋值转换的音标,同时需要音标转化，则进行转换
			LoadToneMarks()
		ElseIf PY_DB(71, 93) <> "a1" And Tpy < 4 Then
			LoadToneNumbers()
		End If
		For b = 1 To Len(Trim(TXT))
			strWord = Mid(Trim(TXT), b, 1)
			If strWord = "" Then
				Tmp1 = ""
			Else
				x = Asc(strWord)
				' Trace for code B0A1 (row 16, column 1): x = -20319, the loop stops at o = 73
				' because PY_Index(73) = -20482 is below x, and y = -20226 + 20319 = 93.
				For o = 1 To UBound(PY_Index)
					If PY_Index(o) < x Then Exit For
				Next
				y = PY_Index(o - 1) - x
				If (y < 0) Or (y > 93) Then
					Tmp = strWord
					n = 1
				Else
					Tmp = PY_DB(o - 2, y)
				End If
			End If
			Select Case Tpy
				Case 1 '数字音阶
					Tmp1 = Tmp
				Case 2
					Tmp1 = IIf(Tmp = strWord, Tmp, Mid(Tmp, 1, Len(Tmp) - 1))
				Case 3
					Tmp1 = Left(Tmp, 1)
				Case 4 '音标音阶
					Tmp1 = Tmp
			End Select
			' Delimiter follows each converted character except the last, and also precedes one
			' that comes after a copied character: "A" plus syllables p1, p2 with "-" gives
			' "A-p1-p2".
			PinYin = PinYin & IIf(Tmp = strWord, Tmp1, IIf(n = 1, Delimiter & Tmp1 & Delimiter, IIf(b = Len(Trim(TXT)), Tmp1, Tmp1 & Delimiter)))
			n = IIf(n = 1, IIf(Tmp = strWord, 1, 0), 0)
		Next
		If FirU Then PinYin = FirUCase(PinYin)
	End Function
	Private Sub LoadToneNumbers()
		'数字声调(zhong1)：每个汉字只取第一个读音，去掉音标，在后面加声调数字(轻声为5)
		Dim Marks As String = ChrW(&H304) & ChrW(&H301) & ChrW(&H30C) & ChrW(&H300)
		Dim strWord As String, Tone As Integer
		' The number form is derived from the tone-mark table, so the file is read again first.
		LoadToneMarks()
		For R = 0 To 71
			For C = 0 To 93
				If PY_DB(R, C) > "" Then
					' Only the first reading is kept. FormD splits each marked vowel into a letter
					' plus a combining mark; dropping the mark and recomposing with FormC keeps ü
					' whole, so "lǜ" becomes "lü4", and a reading with no mark gets 5.
					strWord = Split(PY_DB(R, C), "/")(0).Normalize(System.Text.NormalizationForm.FormD)
					Tone = 5
					For t = 1 To 4
						If InStr(strWord, Mid(Marks, t, 1)) > 0 Then
							Tone = t
							strWord = Replace(strWord, Mid(Marks, t, 1), "")
						End If
					Next
					PY_DB(R, C) = strWord.Normalize(System.Text.NormalizationForm.FormC) & Tone
				End If
			Next
		Next
	End Sub
	Private Sub LoadToneMarks()
		'音标声调(ā/á/ǎ/à)：PinYin.txt每行为GB2312的一区(16-87区)，94个以空格分隔的位，一个汉字的全部读音以"/"分隔
		' The character at row R, column C goes to PY_DB(87 - R, 94 - C). PY_Index(k) is the code
		' of the last column of row 88 - k, so PinYin finds row R at o = 89 - R and y = 94 - C.
		Dim Cols() As String
		ReDim PY_DB(71, 93)
		' Each of the 72 lines needs at least 94 space-separated fields.
		Using sr As New System.IO.StreamReader(GetType(MyNormal).Assembly.GetManifestResourceStream(GetType(MyNormal), "PinYin.txt"))
			For R = 16 To 87
				Cols = Split(sr.ReadLine(), " ")
				For C = 1 To 94
					PY_DB(87 - R, 94 - C) = Cols(C - 1)
				Next
			Next
		End Using
		ReDim PY_Index(73)
		For R = 87 To 15 Step -1
			PY_Index(88 - R) = (&HA0 + R) * 256 + &HFE - 65536 'Asc给出的有符号16位GB2312码
		Next
		' Index 0 repeats index 1, so characters above row 87 get y < 0 and stay as they are.
		PY_Index(0) = PY_Index(1)
	End Sub
	Private Function FirUCase(ByVal TXT As String) As String
		'首字母大写：前一字符不是拼音字母时把字母改为大写，"zhong1guo2"得"Zhong1Guo2"，"中a"得"中A"
		Dim strWord As String, Prev As Boolean
		FirUCase = ""
		For b = 1 To Len(TXT)
			strWord = Mid(TXT, b, 1)
			If UCase(strWord) <> LCase(strWord) Then '有大小写之分的字母(含ā、ü)
				If Not Prev Then strWord = UCase(strWord)
				Prev = True
			Else
				Prev = False
			End If
			FirUCase &= strWord
		Next
	End Function
	Public Function RoundToMultiple(ByVal value As Single, ByVal base As UShort, Optional ByVal xDecimal As UShort = 0, Optional ByVal direction As Short = 0)
		' 前一个数是要舍入的数，后一个数是为此数的倍数基，第3个参数为小数点保留的最大位数，第4个参数为圆整的方式。负数为向下圆整，默认0为四舍五入，正数为向上圆整
		Dim result As Object
		' For base 5, xDecimal sets the decimal place of the step: 12.34 with xDecimal 1 and
		' direction 1 gives Ceiling(24.68) * 5 / 10 = 12.5. Multiples of 10 ignore xDecimal.
		If base = 5 Then
			If direction < 0 Then 'floor下限值
				result = Math.Floor(value * 10 ^ xDecimal / base) * base / 10 ^ xDecimal
			ElseIf direction = 0 Then 'round
				result = Math.Round(value / base, xDecimal) * base
			Else 'ceiling上限值
				result = Math.Ceiling(value * 10 ^ xDecimal / base) * base / 10 ^ xDecimal
			End If
		ElseIf base Mod 10 = 0 Then
			If direction < 0 Then
				result = Math.Floor(value / base) * base
			ElseIf direction = 0 Then
				' Math.Round sends midpoints to the even neighbour: 25 with base 10 gives 2.5,
				' then 2, then 20.
				result = Math.Round(value / base) * base
			Else
				result = Math.Ceiling(value / base) * base
			End If
		Else
			MsgBox("不期望的圆整基数！")
			result = 0
		End If
		RoundToMultiple = result
	End Function
	Public Function XPath(ByVal myPath As String) As String
		'基于WMI技术，将本地目录与本机共享的UNC路径互相映射
		XPath = ""
		Dim objWMIService As Object = GetObject("winmgmts:\\.\root\cimv2")
		Dim colShares As Object
		Dim strShareName As String
		Dim computerName As String = Environ("ComputerName")
		If myPath Like "\\*" Then
			' Only UNC paths naming this computer (case-insensitive) are resolved.
			' "\\PC\docs\a.txt" has root "\\PC\docs"; share "docs" is escaped for WQL and the root
			' is replaced by its local path.
			If StrComp(computerName, Mid(myPath, 3, InStr(3, myPath, "\") - 3), CompareMethod.Text) = 0 Then
				Dim PATH_Root As String = System.IO.Path.GetPathRoot(myPath)
				strShareName = Replace(PATH_Root, "\\" & computerName & "\", "", 1, -1, CompareMethod.Text)
				Dim wqlName As String = Replace(Replace(strShareName, "\", "\\"), "'", "\'")
				colShares = objWMIService.ExecQuery("Select path from Win32_share where name='" & wqlName & "'")
				XPath = Replace(myPath, PATH_Root, colShares.Item("Win32_Share.Name='" & wqlName & "'").path, 1, -1, CompareMethod.Text)
			End If
		Else
			' Shares ending in "$" are skipped; the first share whose local path occurs anywhere
			' in myPath is swapped for "\\computer\share". If none matches, the result is "".
			colShares = objWMIService.ExecQuery("Select path from Win32_share where not name like '%$'")
			For Each shareName In colShares
				If InStr(myPath, shareName.path, CompareMethod.Text) > 0 Then
					XPath = Replace(myPath, shareName.path, "\\" & computerName & "\" & shareName.name, 1, -1, CompareMethod.Text)
					Exit For
				End If
			Next
		End If
		colShares = Nothing
		objWMIService = Nothing
	End Function
	Public Function SortString(ByVal Str As String) As String
		SortString = ""
		Dim Am As String
		Str = UCase(Trim(Str))
		' Each digit and letter appears once, ordered 0–9 then A–Z, and all other characters are
		' dropped: "b2a2!" gives "2AB".
		If Str > "" Then
			For i = 0 To 35
				If i < 10 Then
					Am = CStr(i)
				Else
					Am = Chr(55 + i)
				End If
				If InStr(Str, Am) > 0 Then
					SortString = SortString & Am
				End If
			Next
		End If
	End Function
	Public Function toNumber(ByVal oneArray)
		Dim numArray(UBound(oneArray)) As Object
		Dim arrIndex As Integer
		For arrIndex = 0 To UBound(oneArray)
			' Val keeps only the leading number: "12abc" gives 12 and "abc" gives 0.
			numArray(arrIndex) = Val(oneArray(arrIndex))
		Next
		toNumber = numArray
		numArray = Nothing
	End Function
	Public Function TWOtoOne(ByVal twoD As Object, ByVal NO As Short)
		'将二维数组某行(NO>0)或列(NO<0)转变成一维数组
		Dim n As UShort, indx As UInteger
		Dim Otype As UShort, step_s As Integer
		Dim oneArr() As Object
		' A positive NO fixes the second index and walks the first dimension; a negative NO fixes
		' the first index. NO counts from 1 and is shifted by the walked dimension's lower bound
		' n.
		If NO > 0 Then
			Otype = 1
		Else
			Otype = 2
			NO = Math.Abs(NO)
		End If
		n = LBound(twoD, Otype)
		step_s = UBound(twoD, Otype)
		' A 1-based 3x2 array with NO = 2 gives the 0-based result twoD(1,2), twoD(2,2),
		' twoD(3,2), each uppercased, with DBNull turned into "".
		If n = 1 Then
			ReDim oneArr(step_s - 1)
		Else
			ReDim oneArr(step_s)
		End If
		NO -= 1 - n
		If Otype = 1 Then
			For indx = n To step_s
				If IsDBNull(twoD(indx, NO)) Then
					oneArr(indx - n) = ""
				Else
					oneArr(indx - n) = UCase(twoD(indx, NO))
				End If
			Next
		Else
			For indx = n To step_s
				If IsDBNull(twoD(NO, indx)) Then
					oneArr(indx - n) = ""
				Else
					oneArr(indx - n) = UCase(twoD(NO, indx))
				End If
			Next
		End If
		TWOtoOne = oneArr
	End Function
	Public Function TyreDin(ByVal size As String) As Single
		TyreDin = 0
		Dim k1 As Integer = 0
		Dim k2 As Integer = 0
		size = Trim(size)
		If size > "" Then
			' k1 is the last digit; the run then extends left over digits, "." and "/" up to k2.
			' "205/55R16" stops at "R", giving 16. Values over 100 count as millimetres, so 380
			' gives 15.0 inches.
			For j = Len(size) To 1 Step -1
				Dim MSt As Integer = Asc(Mid(size, j, 1))
				If k1 = 0 Then
					If MSt > 47 And MSt < 58 Then
						k1 = j
					End If
				Else
					If MSt < 46 Or MSt >= 58 Then
						k2 = j + 1
						Exit For
					End If
				End If
			Next
			' If no stop character is found, k2 stays 0 and the result is 0, as for "16".
			If k2 > 0 And k1 > 0 Then
				TyreDin = Val(Mid(size, k2, k1 - k2 + 1))
				If TyreDin > 100 Then TyreDin = Math.Round(TyreDin / 25.4, 1)
			End If
		End If
	End Function
End Class
