' Stand-in for Excel's interop assembly (Microsoft.Office.Interop.Excel) and Office's MsoAutomationSecurity.
' Excel is not to be had here. Only what ZENSATEC calls: the Application (one shared Excel process,
' found by CreateObject through its ProgId), its Workbooks, external references and the enums.
' Workbooks live in memory; .xlsx files are read and written through ClosedXML.

Namespace Microsoft.Office.Core
    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityByUI = 2
        msoAutomationSecurityForceDisable = 3
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum
    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteComments = -4144
    End Enum
    Public Enum XlCellType
        xlCellTypeFormulas = -4123
    End Enum
    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum
    Public Enum Constants
        xlLeft = -4131
        xlTop = -4160
    End Enum
    Public Enum XlLinkType
        xlLinkTypeExcelLinks = 1
    End Enum

    ''' <summary>One Excel process: every Application object shares its open workbooks and settings.</summary>
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Friend Shared Books As New List(Of Workbook)
        Friend Shared BookCount As Integer
        Friend Shared Clip As Shape
        Private Shared sEvents As Boolean = True, sAlerts As Boolean = True, sVisible As Boolean
        Private Shared sSecurity As Microsoft.Office.Core.MsoAutomationSecurity = Microsoft.Office.Core.MsoAutomationSecurity.msoAutomationSecurityLow

        Public ReadOnly Property Name As String = "Microsoft Excel"
        ''' <summary>
        ''' The version is fixed at 16.0 in this stub, whereas Excel reports the version of the
        ''' installed program.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0"
        Public Property EnableEvents As Boolean
            Get
                Return sEvents
            End Get
            Set(value As Boolean)
                sEvents = value
            End Set
        End Property
        Public Property DisplayAlerts As Boolean
            Get
                Return sAlerts
            End Get
            Set(value As Boolean)
                sAlerts = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return sVisible
            End Get
            Set(value As Boolean)
                ' In this stub the value is only stored and no window appears, unlike Excel, which
                ' shows or hides its window.
                sVisible = value
            End Set
        End Property
        Public Property AutomationSecurity As Microsoft.Office.Core.MsoAutomationSecurity
            Get
                Return sSecurity
            End Get
            Set(value As Microsoft.Office.Core.MsoAutomationSecurity)
                sSecurity = value
            End Set
        End Property
        Public ReadOnly Property Workbooks As New Workbooks
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return If(Books.Count = 0, Nothing, Books(Books.Count - 1))
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook?.ActiveSheet
            End Get
        End Property

        ''' <summary>"B3" on the active sheet, "Sheet1!B3", "[Book.xlsx]Sheet1!B3", or a workbook's name "'Book.xlsx'!Tag".</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim s As String = CStr(Cell1), k As Integer = s.LastIndexOf("!"c)
                If k < 0 Then Return CType(ActiveSheet, Worksheet).Range(s)
                Dim pre As String = s.Substring(0, k), ref As String = s.Substring(k + 1)
                If pre.StartsWith("'") AndAlso pre.EndsWith("'") Then pre = pre.Substring(1, pre.Length - 2).Replace("''", "'")
                Dim m = Regex.Match(pre, "^\[(.+)\](.+)$")
                If m.Success Then Return Workbooks(m.Groups(1).Value).Worksheets(m.Groups(2).Value).Range(ref)
                Dim wb = Books.Find(Function(b) String.Equals(b.Name, pre, StringComparison.OrdinalIgnoreCase))
                If wb IsNot Nothing Then Return wb.Names.Find(ref)
                Return ActiveWorkbook.Worksheets(pre).Range(ref)
            End Get
        End Property

        Public Function Intersect(Arg1 As Range, Arg2 As Range) As Range
            If Arg1.Sheet IsNot Arg2.Sheet Then Throw New COMException("Intersect of ranges on different sheets")
            Dim r As New List(Of Rect)
            For Each a In Arg1.Rects
                For Each b In Arg2.Rects
                    Dim x As New Rect(Math.Max(a.R1, b.R1), Math.Max(a.C1, b.C1), Math.Min(a.R2, b.R2), Math.Min(a.C2, b.C2))
                    If x.R1 <= x.R2 AndAlso x.C1 <= x.C2 Then r.Add(x)
                Next
            Next
            Return If(r.Count = 0, Nothing, New Range(Arg1.Sheet, r))
        End Function

        ''' <summary>Adds Arg2's areas to Arg1's; an area that touches another along a whole side joins it.</summary>
        Public Function Union(Arg1 As Range, Arg2 As Range) As Range
            If Arg1.Sheet IsNot Arg2.Sheet Then Throw New COMException("Union of ranges on different sheets")
            Dim r As New List(Of Rect)(Arg1.Rects)
            For Each b In Arg2.Rects
                Dim joined As Boolean = True
                Do While joined
                    joined = False
                    For i = 0 To r.Count - 1
                        Dim a = r(i)
                        If (a.C1 = b.C1 AndAlso a.C2 = b.C2 AndAlso (a.R2 + 1 = b.R1 OrElse b.R2 + 1 = a.R1)) OrElse
                           (a.R1 = b.R1 AndAlso a.R2 = b.R2 AndAlso (a.C2 + 1 = b.C1 OrElse b.C2 + 1 = a.C1)) Then
                            b = New Rect(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
                            r.RemoveAt(i) : joined = True : Exit For
                        End If
                    Next
                Loop
                r.Add(b)
            Next
            Return New Range(Arg1.Sheet, r)
        End Function

        ''' <summary>
        ''' This drops every open workbook without saving or asking, even with DisplayAlerts True,
        ''' whereas Excel prompts to save changed workbooks before quitting.
        ''' </summary>
        Public Sub Quit()
            Books.Clear()
        End Sub

        ''' <summary>Reads an external reference 'dir\[book.xlsx]Sheet'!R3C2; an empty cell gives 0.</summary>
        Public Function ExecuteExcel4Macro([String] As String) As Object
            Dim m = Regex.Match([String], "^'?(.*)\[(.+)\](.+?)'?!R(\d+)C(\d+)$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New COMException("Not an external reference: " & [String])
            Return ReadExternal(m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value, CInt(m.Groups(4).Value), CInt(m.Groups(5).Value))
        End Function

        Friend Shared Function FixPath(p As String) As String
            Return If(Path.DirectorySeparatorChar = "/"c, p.Replace("\"c, "/"c), p)
        End Function

        ''' <summary>A cell of a workbook: the open one of that full name, otherwise its file.</summary>
        Friend Shared Function ReadExternal(dir As String, book As String, sheet As String, row As Integer, col As Integer) As Object
            Dim full As String = Path.Combine(FixPath(dir), book), v As Object
            Dim wb = Books.Find(Function(b) String.Equals(b.FullName, full, StringComparison.OrdinalIgnoreCase) OrElse (dir = "" AndAlso String.Equals(b.Name, book, StringComparison.OrdinalIgnoreCase)))
            If wb IsNot Nothing Then
                v = wb.Worksheets(sheet).Cells(row, col).Value
            Else
                Using x As New XLWorkbook(full)
                    v = Workbook.XLValue(x.Worksheet(sheet).Cell(row, col))
                End Using
            End If
            Return If(v, 0.0)
        End Function

        ''' <summary>Converts the cell references of an A1 formula; ToAbsolute 1 makes them absolute.</summary>
        Public Function ConvertFormula(Formula As Object, FromReferenceStyle As XlReferenceStyle, Optional ToReferenceStyle As Object = Nothing, Optional ToAbsolute As Object = Nothing, Optional RelativeTo As Object = Nothing) As Object
            ' RelativeTo is ignored, and only A1-style references are parsed whatever
            ' FromReferenceStyle says. Excel uses RelativeTo to work out relative R1C1 references.
            Dim toStyle As XlReferenceStyle = If(ToReferenceStyle Is Nothing, FromReferenceStyle, CType(ToReferenceStyle, XlReferenceStyle))
            Return Regex.Replace(CStr(Formula), "(\$?)([A-Z]{1,3})(\$?)(\d+)", Function(m As Match)
                                                                                  Dim ca As Boolean = m.Groups(1).Value = "$", ra As Boolean = m.Groups(3).Value = "$"
                                                                                  If ToAbsolute IsNot Nothing Then ra = (ToAbsolute = 1 OrElse ToAbsolute = 2) : ca = (ToAbsolute = 1 OrElse ToAbsolute = 3)
                                                                                  Dim r As New Excel.Range(Nothing, {New Rect(CInt(m.Groups(4).Value), Excel.Range.ColNum(m.Groups(2).Value), CInt(m.Groups(4).Value), Excel.Range.ColNum(m.Groups(2).Value))})
                                                                                  Return r.Address(ra, ca, toStyle)
                                                                              End Function)
        End Function
    End Class

    Public Class Workbooks
        Implements IEnumerable
        Public ReadOnly Property Count As Integer
            Get
                Return Application.Books.Count
            End Get
        End Property
        ''' <summary>By 1-based index or by name; throws where no such workbook is open.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim wb = Application.Books.Find(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If wb Is Nothing Then Throw New COMException("Subscript out of range")
                    Return wb
                End If
                ' An index past the open workbooks throws the list's ArgumentOutOfRangeException,
                ' not the COM error that Excel raises.
                Return Application.Books(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>
        ''' Template is ignored in this stub, whereas Excel builds the new workbook from the given
        ''' template file.
        ''' </summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Application.BookCount += 1
            Dim wb As New Workbook("Book" & Application.BookCount, "")
            wb.Worksheets.Add()
            Application.Books.Add(wb)
            Return wb
        End Function
        ''' <summary>Opens an .xlsx file; the same file already open is returned, another of its name refused.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing) As Workbook
            ' UpdateLinks and ReadOnly are ignored in this stub, whereas Excel honours both when
            ' opening the file.
            Dim full As String = Path.GetFullPath(Application.FixPath(Filename)), nm As String = Path.GetFileName(full)
            Dim wb = Application.Books.Find(Function(b) String.Equals(b.Name, nm, StringComparison.OrdinalIgnoreCase))
            If wb IsNot Nothing Then
                If String.Equals(wb.FullName, full, StringComparison.OrdinalIgnoreCase) Then Return wb
                Throw New COMException("A workbook named " & nm & " is already open")
            End If
            wb = New Workbook(nm, Path.GetDirectoryName(full))
            wb.Load()
            Application.Books.Add(wb)
            Return wb
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Application.Books.ToList().GetEnumerator()
        End Function
    End Class

    Public Class WorksheetFunction
        ''' <summary>Counts the cells of a range that hold a value or a formula.</summary>
        Public Function CountA(Arg1 As Object) As Double
            Dim r As Range = Arg1
            Return r.Sheet.CellsIn(r).LongCount(Function(c) c.Value.Value IsNot Nothing OrElse c.Value.Formula IsNot Nothing)
        End Function
    End Class
End Namespace
