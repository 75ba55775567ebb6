' Stand-in for Excel's interop assembly: Range (areas of cells, whole rows or whole columns of a
' worksheet), its Areas, Font, Interior, Phonetics and Characters.

Namespace Microsoft.Office.Interop.Excel
    Friend Structure Rect
        Public R1, C1, R2, C2 As Integer
        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        End Sub
        Public Function Holds(r As Integer, c As Integer) As Boolean
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function
        Public ReadOnly Property Size As Long
            Get
                Return CLng(R2 - R1 + 1) * (C2 - C1 + 1)
            End Get
        End Property
    End Structure

    ''' <summary>Kind 0 is a range of cells, 1 one got from Rows, 2 one got from Columns: Count, Item and For Each go by it.</summary>
    Public Class Range
        Implements IEnumerable
        Friend Const MaxR As Integer = 1048576, MaxC As Integer = 16384
        Friend Const RowH As Double = 15, ColW As Double = 48
        Friend ReadOnly Sheet As Worksheet, Rects As List(Of Rect), Kind As Integer

        Friend Sub New(sh As Worksheet, r As IEnumerable(Of Rect), Optional k As Integer = 0)
            Sheet = sh : Rects = r.ToList() : Kind = k
        End Sub
        Private Function Make(r As Rect, Optional k As Integer = 0) As Range
            Return New Range(Sheet, {r}, k)
        End Function

        Friend Shared Function ColNum(s As String) As Integer
            Dim n As Integer
            For Each ch In s.ToUpper()
                n = n * 26 + AscW(ch) - 64
            Next
            Return n
        End Function
        Friend Shared Function ColName(c As Integer) As String
            Dim s As String = ""
            Do While c > 0
                s = ChrW(65 + (c - 1) Mod 26) & s : c = (c - 1) \ 26
            Loop
            Return s
        End Function
        ''' <summary>The areas of an A1 address, or Nothing when it is not one.</summary>
        Friend Shared Function Parse(s As String) As List(Of Rect)
            Dim l As New List(Of Rect)
            For Each p In s.Replace("$", "").ToUpper().Split(","c)
                Dim m = Regex.Match(p.Trim(), "^([A-Z]{1,3})(\d+)(?::([A-Z]{1,3})(\d+))?$|^(\d+):(\d+)$|^([A-Z]{1,3}):([A-Z]{1,3})$")
                If Not m.Success Then Return Nothing
                Dim g = m.Groups
                If g(1).Success Then
                    Dim r2 = If(g(3).Success, CInt(g(4).Value), CInt(g(2).Value)), c2 = ColNum(If(g(3).Success, g(3).Value, g(1).Value))
                    l.Add(New Rect(Math.Min(CInt(g(2).Value), r2), Math.Min(ColNum(g(1).Value), c2), Math.Max(CInt(g(2).Value), r2), Math.Max(ColNum(g(1).Value), c2)))
                ElseIf g(5).Success Then
                    l.Add(New Rect(Math.Min(CInt(g(5).Value), CInt(g(6).Value)), 1, Math.Max(CInt(g(5).Value), CInt(g(6).Value)), MaxC))
                Else
                    l.Add(New Rect(1, Math.Min(ColNum(g(7).Value), ColNum(g(8).Value)), MaxR, Math.Max(ColNum(g(7).Value), ColNum(g(8).Value))))
                End If
            Next
            Return l
        End Function

        ''' <summary>"$A$1:$C$3,$E$5", whole rows "$2:$8", whole columns "$A:$C"; or R1C1.</summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Boolean = True, Optional ColumnAbsolute As Boolean = True, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Get
                Dim rd As String = If(RowAbsolute, "$", ""), cd As String = If(ColumnAbsolute, "$", "")
                Return String.Join(",", Rects.Select(Function(a)
                                                         ' In R1C1 style these addresses are always absolute,
                                                         ' because RowAbsolute and ColumnAbsolute are ignored
                                                         ' here, unlike Excel, which writes relative parts
                                                         ' such as R[1]C[-2] when either argument is False.
                                                         If ReferenceStyle = XlReferenceStyle.xlR1C1 Then
                                                             If a.C1 = 1 AndAlso a.C2 = MaxC Then Return "R" & a.R1 & If(a.R2 <> a.R1, ":R" & a.R2, "")
                                                             If a.R1 = 1 AndAlso a.R2 = MaxR Then Return "C" & a.C1 & If(a.C2 <> a.C1, ":C" & a.C2, "")
                                                             Return "R" & a.R1 & "C" & a.C1 & If(a.Size > 1, ":R" & a.R2 & "C" & a.C2, "")
                                                         End If
                                                         If a.C1 = 1 AndAlso a.C2 = MaxC Then Return rd & a.R1 & ":" & rd & a.R2
                                                         If a.R1 = 1 AndAlso a.R2 = MaxR Then Return cd & ColName(a.C1) & ":" & cd & ColName(a.C2)
                                                         Return cd & ColName(a.C1) & rd & a.R1 & If(a.Size > 1, ":" & cd & ColName(a.C2) & rd & a.R2, "")
                                                     End Function))
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Rects(0).R1
            End Get
        End Property
        Public ReadOnly Property Column As Integer
            Get
                Return Rects(0).C1
            End Get
        End Property
        Public ReadOnly Property Parent As Object
            Get
                Return Sheet
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Rects, 1)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Rects, 2)
            End Get
        End Property
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Rects)
            End Get
        End Property
        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Rects.Select(Function(a) New Rect(a.R1, 1, a.R2, MaxC)), 1)
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, Rects.Select(Function(a) New Rect(1, a.C1, MaxR, a.C2)), 2)
            End Get
        End Property
        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Rects.Select(Function(a) Make(a, Kind)).ToList())
            End Get
        End Property
        ''' <summary>Cells: all of them; rows or columns: those of the first area.</summary>
        Public ReadOnly Property Count As Long
            Get
                If Kind = 1 Then Return Rects(0).R2 - Rects(0).R1 + 1
                If Kind = 2 Then Return Rects(0).C2 - Rects(0).C1 + 1
                Return Rects.Sum(Function(a) a.Size)
            End Get
        End Property

        ''' <summary>A row, column or cell (row by row) by number, a cell by row and column, or rows/cells by a relative address.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim a = Rects(0)
                If TypeOf RowIndex Is String Then
                    Dim p = Parse(RowIndex)(0)
                    If Kind = 1 Then Return Make(New Rect(a.R1 + p.R1 - 1, a.C1, a.R1 + p.R2 - 1, a.C2), 1)
                    If Kind = 2 Then Return Make(New Rect(a.R1, a.C1 + p.C1 - 1, a.R2, a.C1 + p.C2 - 1), 2)
                    Return Make(New Rect(a.R1 + p.R1 - 1, a.C1 + p.C1 - 1, a.R1 + p.R2 - 1, a.C1 + p.C2 - 1))
                End If
                Dim i As Integer = CInt(RowIndex)
                If Kind = 1 Then Return Make(New Rect(a.R1 + i - 1, a.C1, a.R1 + i - 1, a.C2), 1)
                If Kind = 2 Then Return Make(New Rect(a.R1, a.C1 + i - 1, a.R2, a.C1 + i - 1), 2)
                Dim r As Integer, c As Integer
                If ColumnIndex Is Nothing Then
                    r = a.R1 + (i - 1) \ (a.C2 - a.C1 + 1) : c = a.C1 + (i - 1) Mod (a.C2 - a.C1 + 1)
                Else
                    r = a.R1 + i - 1 : c = a.C1 + CInt(ColumnIndex) - 1
                End If
                Return Make(New Rect(r, c, r, c))
            End Get
        End Property

        Public Function Offset(Optional RowOffset As Integer = 0, Optional ColumnOffset As Integer = 0) As Range
            Dim l = Rects.Select(Function(a) New Rect(a.R1 + RowOffset, a.C1 + ColumnOffset, a.R2 + RowOffset, a.C2 + ColumnOffset)).ToList()
            If l.Exists(Function(a) a.R1 < 1 OrElse a.C1 < 1 OrElse a.R2 > MaxR OrElse a.C2 > MaxC) Then Throw New COMException("Application-defined or object-defined error")
            Return New Range(Sheet, l)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim l As New List(Of Range)
            For Each a In Rects
                If Kind = 1 Then
                    For r = a.R1 To a.R2 : l.Add(Make(New Rect(r, a.C1, r, a.C2), 1)) : Next
                ElseIf Kind = 2 Then
                    For c = a.C1 To a.C2 : l.Add(Make(New Rect(a.R1, c, a.R2, c), 2)) : Next
                Else
                    For r = a.R1 To a.R2
                        For c = a.C1 To a.C2 : l.Add(Make(New Rect(r, c, r, c))) : Next
                    Next
                End If
            Next
            Return l.GetEnumerator()
        End Function

        ''' <summary>One value, or a 1-based 2-D array of the first area's values.</summary>
        Private Function GetValues(two As Boolean) As Object
            Dim a = Rects(0)
            Dim f = Function(r As Integer, c As Integer) As Object
                        Dim x As Cell = Nothing
                        If Not Sheet.Data.TryGetValue(Worksheet.Key(r, c), x) Then Return Nothing
                        Return If(two AndAlso TypeOf x.Value Is Date, CDate(x.Value).ToOADate(), x.Value)
                    End Function
            If a.Size = 1 Then Return f(a.R1, a.C1)
            Dim v = Array.CreateInstance(GetType(Object), {a.R2 - a.R1 + 1, a.C2 - a.C1 + 1}, {1, 1})
            For r = a.R1 To a.R2
                For c = a.C1 To a.C2
                    v.SetValue(f(r, c), r - a.R1 + 1, c - a.C1 + 1)
                Next
            Next
            Return v
        End Function
        ''' <summary>Like typing: "" empties, a numeric text becomes a number, "=..." a formula. An array goes onto each area from its top left.</summary>
        Private Sub SetValues(v As Object)
            Sheet.CheckWrite()
            For Each a In Rects
                For r = a.R1 To a.R2
                    For c = a.C1 To a.C2
                        Dim x As Object = v
                        If TypeOf v Is Array Then
                            Dim arr As Array = v, i = r - a.R1, j = c - a.C1
                            If arr.Rank = 1 Then
                                ' A one-dimensional array fills only the first row of each area
                                ' here, unlike Excel, which repeats it down every row. Cells
                                ' beyond the array's end keep their old values, where Excel writes
                                ' #N/A.
                                If i > 0 Or j > arr.GetUpperBound(0) - arr.GetLowerBound(0) Then Continue For
                                x = arr.GetValue(arr.GetLowerBound(0) + j)
                            Else
                                ' Cells past the array's last row or column keep their old values,
                                ' unlike Excel, which fills them with #N/A.
                                If i > arr.GetUpperBound(0) - arr.GetLowerBound(0) Or j > arr.GetUpperBound(1) - arr.GetLowerBound(1) Then Continue For
                                x = arr.GetValue(arr.GetLowerBound(0) + i, arr.GetLowerBound(1) + j)
                            End If
                        End If
                        Dim cell = Sheet.GetCell(r, c)
                        cell.Formula = Nothing
                        If TypeOf x Is String Then
                            Dim s As String = x
                            If s.StartsWith("=") And s.Length > 1 Then
                                cell.Formula = s : x = Sheet.Eval(s)
                            ElseIf s.StartsWith("'") Then
                                x = s.Substring(1)
                            ElseIf s = "" Then
                                x = Nothing
                            ElseIf IsNumeric(s) Then
                                x = CDbl(s)
                            End If
                        ElseIf x IsNot Nothing AndAlso Not (TypeOf x Is Boolean OrElse TypeOf x Is Date) AndAlso IsNumeric(x) Then
                            x = CDbl(x)
                        End If
                        cell.Value = x
                    Next
                Next
            Next
        End Sub
        Public Property Value As Object
            Get
                Return GetValues(False)
            End Get
            Set(v As Object)
                SetValues(v)
            End Set
        End Property
        Public Property Value2 As Object
            Get
                Return GetValues(True)
            End Get
            Set(v As Object)
                SetValues(v)
            End Set
        End Property

        Private Function Existing() As List(Of KeyValuePair(Of Long, Cell))
            Return Sheet.CellsIn(Me)
        End Function
        ''' <summary>True, False, or DBNull where some cells hold formulas and others not.</summary>
        Public ReadOnly Property HasFormula As Object
            Get
                Dim n = Existing().LongCount(Function(kv) kv.Value.Formula IsNot Nothing)
                If n = 0 Then Return False
                If n = Count Then Return True
                Return DBNull.Value
            End Get
        End Property
        ''' <summary>The cells holding formulas (of the whole used range where this is one cell); throws where there is none.</summary>
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' The Type and Value arguments are ignored, so formula cells are returned whatever
            ' cell type is asked for, unlike Excel, which picks constants, blanks, comments and
            ' other kinds by Type.
            Dim src = If(Count = 1, Sheet.UsedRange, Me), app As New Application, res As Range = Nothing
            For Each kv In Sheet.CellsIn(src).Where(Function(x) x.Value.Formula IsNot Nothing)
                Dim one = Make(New Rect(Worksheet.RowOf(kv.Key), Worksheet.ColOf(kv.Key), Worksheet.RowOf(kv.Key), Worksheet.ColOf(kv.Key)))
                res = If(res Is Nothing, one, app.Union(res, one))
            Next
            If res Is Nothing Then Throw New COMException("No cells were found.")
            Return res
        End Function
        Public Sub Clear()
            Sheet.CheckWrite()
            For Each kv In Existing()
                Sheet.Data.Remove(kv.Key)
            Next
        End Sub
        Public Sub ClearContents()
            Sheet.CheckWrite()
            For Each kv In Existing()
                kv.Value.Value = Nothing : kv.Value.Formula = Nothing
            Next
        End Sub

        ''' <summary>A format of all cells: one value, or DBNull where they differ.</summary>
        Friend Function GetFormat(f As Func(Of Cell, Object)) As Object
            Dim l = Existing().Select(Function(kv) f(kv.Value)).ToList()
            If l.Count < Count Then l.Add(f(New Cell))
            If l.Distinct().Count() = 1 Then Return l(0)
            Return DBNull.Value
        End Function
        ''' <summary>Sets a format on every cell; on whole rows or columns, on the cells in use.</summary>
        Friend Sub SetFormat(f As Action(Of Cell))
            For Each a In Rects
                ' Areas over a million cells, such as whole rows or columns, get the format only
                ' on cells that already exist. Cells filled in later keep the default, unlike
                ' Excel, where row and column formatting applies to new entries too.
                If a.Size > 1000000 Then
                    For Each kv In Sheet.CellsIn(Make(a)) : f(kv.Value) : Next
                Else
                    For r = a.R1 To a.R2
                        For c = a.C1 To a.C2 : f(Sheet.GetCell(r, c)) : Next
                    Next
                End If
            Next
        End Sub
        Public ReadOnly Property Font As New Font(Me)
        Public ReadOnly Property Interior As New Interior(Me)
        Public ReadOnly Property Phonetics As New Phonetics(Me)
        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            ' Start and Length are ignored, so the result always covers all the text of the cells,
            ' unlike Excel, which returns only the stated run of characters.
            Return New Characters(Me)
        End Function
        Public Property WrapText As Object
            Get
                Return GetFormat(Function(c) c.Wrap)
            End Get
            Set(v As Object)
                SetFormat(Sub(c) c.Wrap = CBool(v))
            End Set
        End Property
        Public Property HorizontalAlignment As Object
            Get
                Return GetFormat(Function(c) c.HAlign)
            End Get
            Set(v As Object)
                SetFormat(Sub(c) c.HAlign = CInt(v))
            End Set
        End Property
        Public Property VerticalAlignment As Object
            Get
                Return GetFormat(Function(c) c.VAlign)
            End Get
            Set(v As Object)
                SetFormat(Sub(c) c.VAlign = CInt(v))
            End Set
        End Property

        ''' <summary>The merged area holding the first cell, or this range.</summary>
        Public ReadOnly Property MergeArea As Range
            Get
                For Each m In Sheet.Merges
                    If m.Holds(Row, Column) Then Return Make(m)
                Next
                Return Me
            End Get
        End Property
        Public Sub Merge()
            Sheet.Merges.Add(Rects(0))
        End Sub
        ''' <summary>Pastes the shape last copied, under its name, at the top left of this range.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            ' Paste, Operation, SkipBlanks and Transpose are ignored, and only a copied shape is
            ' placed, unlike Excel, which pastes the clipboard's cells according to the paste
            ' type.
            If Application.Clip Is Nothing Then Throw New COMException("PasteSpecial method of Range class failed")
            Application.Clip.PasteAt(Sheet, Left, Top)
            Return True
        End Function
        ' Positions in points, every row 15 and every column 48 high or wide (Excel's standard).
        Public ReadOnly Property Left As Double
            Get
                Return (Column - 1) * ColW
            End Get
        End Property
        Public ReadOnly Property Top As Double
            Get
                Return (Row - 1) * RowH
            End Get
        End Property
        Public ReadOnly Property Width As Double
            Get
                Return (Rects(0).C2 - Rects(0).C1 + 1) * ColW
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return (Rects(0).R2 - Rects(0).R1 + 1) * RowH
            End Get
        End Property
    End Class

    Public Class Areas
        Implements IEnumerable
        Private ReadOnly L As List(Of Range)
        Friend Sub New(l As List(Of Range))
            Me.L = l
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return L(Index - 1)
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.GetEnumerator()
        End Function
    End Class

    Public Class Font
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public Property ColorIndex As Object
            Get
                Return R.GetFormat(Function(c) c.FontColor)
            End Get
            Set(v As Object)
                R.SetFormat(Sub(c) c.FontColor = CInt(v))
            End Set
        End Property
    End Class

    Public Class Interior
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public Property ColorIndex As Object
            Get
                Return R.GetFormat(Function(c) c.Fill)
            End Get
            Set(v As Object)
                R.SetFormat(Sub(c) c.Fill = CInt(v))
            End Set
        End Property
    End Class

    Public Class Phonetics
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public Property Visible As Object
            Get
                Return R.GetFormat(Function(c) c.PhVisible)
            End Get
            Set(v As Object)
                R.SetFormat(Sub(c) c.PhVisible = CBool(v))
            End Set
        End Property
    End Class

    Public Class Characters
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        ''' <summary>The phonetic text of the cells.</summary>
        Public Property PhoneticCharacters As Object
            Get
                Return R.GetFormat(Function(c) c.Phonetic)
            End Get
            Set(v As Object)
                R.SetFormat(Sub(c) c.Phonetic = CStr(v))
            End Set
        End Property
    End Class
End Namespace
