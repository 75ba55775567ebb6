' Stand-in for Excel's interop assembly: workbooks, worksheets, names, custom document properties
' and shapes, kept in memory. Cell values, formulas and custom properties go to and from .xlsx through ClosedXML.

Namespace Microsoft.Office.Interop.Excel
    Public Class Workbook
        Public ReadOnly Property Name As String
        Public ReadOnly Property Path As String
        Public ReadOnly Property Worksheets As New Sheets(Me)
        Public ReadOnly Property Names As New Names(Me)
        Public ReadOnly Property CustomDocumentProperties As New DocumentProperties
        Public Property Saved As Boolean = True
        Private ReadOnly Win As New Window
        Friend Active As Worksheet

        Friend Sub New(nm As String, dir As String)
            Name = nm : Path = dir
        End Sub
        Public ReadOnly Property FullName As String
            Get
                Return If(Path = "", Name, System.IO.Path.Combine(Path, Name))
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Active
            End Get
        End Property
        Public ReadOnly Property Windows(Index As Object) As Window
            Get
                ' Index is ignored here and the workbook has a single window, so any index gives
                ' it; Excel picks the window by number or caption and fails on one that does not
                ' exist.
                Return Win
            End Get
        End Property
        ''' <summary>
        ''' Parent and Application build a new Application on each call in this stub, where Excel
        ''' returns the same application object that holds the workbook.
        ''' </summary>
        Public ReadOnly Property Parent As Object
            Get
                Return New Application
            End Get
        End Property
        Public ReadOnly Property Application As Application
            Get
                Return New Application
            End Get
        End Property

        ''' <summary>
        ''' With SaveChanges left out, this stub closes without saving, where Excel asks the user
        ''' about unsaved changes unless alerts are turned off.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing Then
                    Dim full As String = IO.Path.GetFullPath(Excel.Application.FixPath(Filename))
                    _Name = IO.Path.GetFileName(full) : _Path = IO.Path.GetDirectoryName(full)
                End If
                Save()
            End If
            Excel.Application.Books.Remove(Me)
        End Sub

        ''' <summary>Writes the cell values, formulas and custom properties to FullName as .xlsx.</summary>
        Public Sub Save()
            If Path = "" Then Throw New COMException("The workbook has no file yet")
            Using x As New XLWorkbook
                For Each sh In Worksheets.List
                    Dim ws = x.Worksheets.Add(sh.Name)
                    For Each kv In sh.Data
                        Dim c = ws.Cell(Worksheet.RowOf(kv.Key), Worksheet.ColOf(kv.Key))
                        If kv.Value.Value IsNot Nothing Then c.Value = XLCellValue.FromObject(kv.Value.Value)
                        If kv.Value.Formula IsNot Nothing Then c.FormulaA1 = kv.Value.Formula.Substring(1)
                    Next
                Next
                Dim cp As Object = x.CustomProperties
                For Each p In CustomDocumentProperties.List
                    cp.Add(p.Name, p.Value)
                Next
                x.SaveAs(FullName)
            End Using
            Saved = True
        End Sub

        Friend Sub Load()
            Using x As New XLWorkbook(FullName)
                For Each ws In x.Worksheets
                    Dim sh = Worksheets.Add()
                    sh.Name = ws.Name
                    For Each c In ws.CellsUsed()
                        Dim v = XLValue(c)
                        If v IsNot Nothing Or c.HasFormula Then
                            Dim cell = sh.GetCell(c.Address.RowNumber, c.Address.ColumnNumber)
                            cell.Value = v
                            If c.HasFormula Then cell.Formula = "=" & c.FormulaA1
                        End If
                    Next
                Next
                For Each p In x.CustomProperties
                    CustomDocumentProperties.List.Add(New DocumentProperty With {.Name = p.Name, .Value = p.Value})
                Next
            End Using
            Active = Worksheets.List(0)
        End Sub

        Friend Shared Function XLValue(c As IXLCell) As Object
            Return ToObj(If(c.HasFormula, c.CachedValue, c.Value))
        End Function
        Friend Shared Function ToObj(v As XLCellValue) As Object
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.DateTime : Return v.GetDateTime()
                Case Else : Return v.ToString()
            End Select
        End Function

        Private Shared ReadOnly LinkRx As New Regex("(?:'([^'\[]*))?\[([^\]]+)\]")
        Private Shared Function LinkName(m As Match) As String
            Dim d As String = m.Groups(1).Value
            Return If(d = "", m.Groups(2).Value, System.IO.Path.Combine(Excel.Application.FixPath(d), m.Groups(2).Value))
        End Function

        ''' <summary>The workbooks that this one's formulas refer to, as a 1-based array, or Nothing.</summary>
        Public Function LinkSources(Optional Type As Object = Nothing) As Object
            Dim s As New List(Of String)
            For Each sh In Worksheets.List
                For Each c In sh.Data.Values
                    If c.Formula IsNot Nothing Then
                        For Each m As Match In LinkRx.Matches(c.Formula)
                            If Not s.Contains(LinkName(m), StringComparer.OrdinalIgnoreCase) Then s.Add(LinkName(m))
                        Next
                    End If
                Next
            Next
            If s.Count = 0 Then Return Nothing
            Dim a = Array.CreateInstance(GetType(Object), {s.Count}, {1})
            For i = 0 To s.Count - 1
                a.SetValue(s(i), i + 1)
            Next
            Return a
        End Function

        ''' <summary>The formulas that refer to that workbook become their values.</summary>
        Public Sub BreakLink(Name As String, Type As XlLinkType)
            For Each sh In Worksheets.List
                For Each c In sh.Data.Values
                    If c.Formula IsNot Nothing AndAlso LinkRx.Matches(c.Formula).Cast(Of Match).Any(Function(m) String.Equals(LinkName(m), Name, StringComparison.OrdinalIgnoreCase)) Then c.Formula = Nothing
                Next
            Next
        End Sub
    End Class

    Public Class Window
        Public Property Visible As Boolean = True
    End Class

    Public Class Sheets
        Implements IEnumerable
        Friend ReadOnly List As New List(Of Worksheet)
        Private ReadOnly Book As Workbook
        Private Made As Integer
        Friend Sub New(wb As Workbook)
            Book = wb
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        ''' <summary>By name or 1-based index; throws where there is no such sheet.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    Dim sh = List.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If sh Is Nothing Then Throw New COMException("Subscript out of range")
                    Return sh
                End If
                ' A number outside 1 to Count raises the list's ArgumentOutOfRangeException here,
                ' where Excel raises a COM "Subscript out of range" error.
                Return List(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>
        ''' Before and After are ignored, so the new sheet always goes last in this stub, where
        ''' Excel puts it before the active sheet when neither is given.
        ''' </summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Worksheet
            Made += 1
            Dim sh As New Worksheet(Book, "Sheet" & Made)
            List.Add(sh) : Book.Active = sh
            Return sh
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    ''' <summary>Workbook-level defined names.</summary>
    Public Class Names
        Private ReadOnly Book As Workbook
        Private ReadOnly Map As New Dictionary(Of String, Range)(StringComparer.OrdinalIgnoreCase)
        Friend Sub New(wb As Workbook)
            Book = wb
        End Sub
        ''' <summary>RefersTo is a Range or a text such as "=Sheet1!$A$1".</summary>
        Public Function Add(Name As String, RefersTo As Object) As Object
            Dim r As Range = TryCast(RefersTo, Range)
            If r Is Nothing Then
                Dim s As String = CStr(RefersTo).TrimStart("="c), k As Integer = s.LastIndexOf("!"c)
                r = Book.Worksheets(s.Substring(0, k).Trim("'"c)).Range(s.Substring(k + 1))
            End If
            Map(Name) = r
            Return r
        End Function
        Friend Function Find(nm As String) As Range
            If Not Map.ContainsKey(nm) Then Throw New COMException("Method 'Range' failed: no name " & nm)
            Return Map(nm)
        End Function
    End Class

    Public Class DocumentProperty
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class DocumentProperties
        Friend ReadOnly List As New List(Of DocumentProperty)
        ''' <summary>Type is an MsoDocProperties value (1 number, 2 boolean, 3 date, 4 string, 5 float); throws where the name exists.</summary>
        Public Function Add(Name As String, LinkToContent As Boolean, Optional Type As Object = Nothing, Optional Value As Object = Nothing) As DocumentProperty
            If List.Exists(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase)) Then Throw New COMException("Property " & Name & " exists")
            Select Case If(IsNumeric(Type), CInt(Type), 0)
                Case 1 : Value = CInt(Value)
                Case 2 : Value = CBool(Value)
                Case 3 : Value = CDate(Value)
                Case 4 : Value = CStr(Value)
                Case 5 : Value = CDbl(Value)
            End Select
            Dim d As New DocumentProperty With {.Name = Name, .Value = Value}
            List.Add(d)
            Return d
        End Function
        Default Public ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                Dim d = List.Find(Function(p) String.Equals(p.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If d Is Nothing Then Throw New COMException("No property " & CStr(Index))
                Return d
            End Get
        End Property
    End Class

    Friend Class Cell
        Public Value As Object, Formula As String
        Public FontColor As Object = -4105, Fill As Object = -4142
        Public Wrap As Object = False, HAlign As Object = 1, VAlign As Object = -4107
        Public Phonetic As String = "", PhVisible As Object = False
    End Class

    Public Class Worksheet
        Public Property Name As String
        Private ReadOnly Book As Workbook
        Friend ReadOnly Data As New SortedDictionary(Of Long, Cell)
        Friend ReadOnly Merges As New List(Of Rect)
        Friend ReadOnly ShapeList As New List(Of Shape)
        Private Password As String
        Public ReadOnly Property ProtectContents As Boolean

        Friend Sub New(wb As Workbook, nm As String)
            Book = wb : Name = nm
        End Sub
        Friend Shared Function Key(r As Integer, c As Integer) As Long
            Return (CLng(r) - 1) * Excel.Range.MaxC + c - 1
        End Function
        Friend Shared Function RowOf(k As Long) As Integer
            Return CInt(k \ Excel.Range.MaxC) + 1
        End Function
        Friend Shared Function ColOf(k As Long) As Integer
            Return CInt(k Mod Excel.Range.MaxC) + 1
        End Function
        Friend Function GetCell(r As Integer, c As Integer) As Cell
            Dim k = Key(r, c), x As Cell = Nothing
            If Not Data.TryGetValue(k, x) Then x = New Cell : Data(k) = x
            Return x
        End Function
        ''' <summary>The existing cells inside a range, area by area, each row by row.</summary>
        Friend Function CellsIn(r As Range) As List(Of KeyValuePair(Of Long, Cell))
            Dim l As New List(Of KeyValuePair(Of Long, Cell))
            For Each a In r.Rects
                l.AddRange(Data.Where(Function(kv) a.Holds(RowOf(kv.Key), ColOf(kv.Key))))
            Next
            Return l
        End Function
        Friend Sub CheckWrite()
            If ProtectContents Then Throw New COMException("The cell or chart is on a protected sheet.")
            Book.Saved = False
        End Sub
        ''' <summary>A formula's value: an external reference is read from its workbook; other formulas through ClosedXML.</summary>
        Friend Function Eval(f As String) As Object
            Dim m = Regex.Match(f, "^='?([^'\[]*)\[([^\]]+)\]([^'!]+)'?!\$?([A-Z]{1,3})\$?(\d+)$", RegexOptions.IgnoreCase)
            If m.Success Then Return Application.ReadExternal(m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value, CInt(m.Groups(5).Value), Excel.Range.ColNum(m.Groups(4).Value))
            Try
                Dim v As Object = XLWorkbook.EvaluateExpr(f.Substring(1))
                If TypeOf v Is XLCellValue Then v = Workbook.ToObj(v)
                Return If(TypeOf v Is String AndAlso v = "", Nothing, v)
            Catch
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property Parent As Object
            Get
                Return Book
            End Get
        End Property
        ''' <summary>An A1 address (several areas, "2:8", "A:C") or a defined name of the workbook.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim l = Excel.Range.Parse(CStr(Cell1))
                If l IsNot Nothing Then Return New Range(Me, l)
                Return Book.Names.Find(CStr(Cell1))
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, {New Rect(1, 1, Excel.Range.MaxR, Excel.Range.MaxC)}, 1)
            End Get
        End Property
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, {New Rect(1, 1, Excel.Range.MaxR, Excel.Range.MaxC)})
            End Get
        End Property
        ''' <summary>From the first to the last row and column holding a value or a format; A1 when empty.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If Data.Count = 0 Then Return Range("A1")
                Dim ks = Data.Keys
                Return New Range(Me, {New Rect(ks.Min(Function(k) RowOf(k)), ks.Min(Function(k) ColOf(k)), ks.Max(Function(k) RowOf(k)), ks.Max(Function(k) ColOf(k)))})
            End Get
        End Property
        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property
        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing, Optional Contents As Object = Nothing, Optional Scenarios As Object = Nothing, Optional UserInterfaceOnly As Object = Nothing, Optional AllowFormattingCells As Object = Nothing)
            Me.Password = If(Password Is Nothing, "", CStr(Password))
            _ProtectContents = Contents Is Nothing OrElse CBool(Contents)
        End Sub
        Public Sub Unprotect(Optional Password As Object = Nothing)
            If ProtectContents AndAlso Me.Password <> If(Password Is Nothing, "", CStr(Password)) Then Throw New COMException("The password you supplied is not correct.")
            _ProtectContents = False
        End Sub
    End Class

    Public Class Shapes
        Private ReadOnly Sheet As Worksheet
        Friend Sub New(sh As Worksheet)
            Sheet = sh
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Sheet.ShapeList.Count
            End Get
        End Property
        ''' <summary>By name (the first of that name) or 1-based index; throws where there is none.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                If Not TypeOf Index Is String Then Return Sheet.ShapeList(CInt(Index) - 1)
                Dim s = Sheet.ShapeList.Find(Function(x) x.Name = CStr(Index))
                If s Is Nothing Then Throw New COMException("The item with the specified name wasn't found.")
                Return s
            End Get
        End Property
        ''' <summary>Width and height -1 give the picture's own size in points.</summary>
        Public Function AddPicture(Filename As String, LinkToFile As Object, SaveWithDocument As Object, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            Sheet.CheckWrite()
            If Width = -1 Or Height = -1 Then
                Using img = System.Drawing.Image.FromFile(Application.FixPath(Filename))
                    If Width = -1 Then Width = img.Width * 72 / If(img.HorizontalResolution > 0, img.HorizontalResolution, 96)
                    If Height = -1 Then Height = img.Height * 72 / If(img.VerticalResolution > 0, img.VerticalResolution, 96)
                End Using
            ElseIf Not File.Exists(Application.FixPath(Filename)) Then
                Throw New FileNotFoundException(Filename)
            End If
            Dim s As New Shape With {.Sheet = Sheet, .Name = "Picture " & (Sheet.ShapeList.Count + 1), .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            Sheet.ShapeList.Add(s)
            Return s
        End Function
    End Class

    Public Class Shape
        Friend Sheet As Worksheet
        Private H As Double
        Public Property Name As String
        Public Property Left As Double
        Public Property Top As Double
        ''' <summary>
        ''' Setting Width never rescales the height here, even with LockAspectRatio set, where Excel
        ''' keeps the proportions from either side.
        ''' </summary>
        Public Property Width As Double
        ''' <summary>Nonzero keeps the proportions: setting the height scales the width.</summary>
        Public Property LockAspectRatio As Integer
        Public Property Height As Double
            Get
                Return H
            End Get
            Set(value As Double)
                If LockAspectRatio <> 0 AndAlso H <> 0 Then Width = Width * value / H
                H = value
            End Set
        End Property
        Public Sub Copy()
            ' The copy goes only to Application.Clip, not the system clipboard as in Excel, so
            ' only PasteAt in this program can paste it.
            Application.Clip = CType(MemberwiseClone(), Shape)
        End Sub
        Public Sub Delete()
            Sheet.ShapeList.Remove(Me)
        End Sub
        Friend Function PasteAt(sh As Worksheet, l As Double, t As Double) As Shape
            Dim s = CType(MemberwiseClone(), Shape)
            s.Sheet = sh : s.Left = l : s.Top = t
            sh.ShapeList.Add(s)
            Return s
        End Function
    End Class
End Namespace
