' Stand-in for ADO (the COM library ADODB) with the provider Microsoft.ACE.OLEDB.12.0, neither of
' which is to be had here. Only what ZENSATEC calls.
' - An Access file: the Access engine can't be had, so an SQLite database file stands in for the
'   .accdb and the SQL is handed on to SQLite (Mono.Data.Sqlite), which is given Access's cstr().
'   SQLite has no password: "Jet OLEDB:Database Password" in the connection string is ignored.
' - An Excel file (Extended Properties 'Excel ...;HDR=NO'): "select * from [Sheet$B2:C3]" reads
'   that range, "select * from [Sheet$]" the sheet's used range, with no header row, handed on to
'   ClosedXML. Fields are those of the first record; Update writes the changed ones back into the
'   cells and saves the file, refused where the connection has IMEX=1 (which opens it read-only).
' - GetRows leaves the recordset at its end (EOF), where Fields fails until MoveFirst.

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum
Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenForwardOnly = 0
    adOpenKeyset = 1
    adOpenDynamic = 2
    adOpenStatic = 3
End Enum
Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockPessimistic = 2
    adLockOptimistic = 3
    adLockBatchOptimistic = 4
End Enum

Public Class Connection
    Public Property Provider As String
    Public Property ConnectionString As String
    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Db Is Nothing AndAlso Book Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
        End Get
    End Property
    Friend Db As SqliteConnection, Book As XLWorkbook, [ReadOnly] As Boolean

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(CStrFunction))
    End Sub

    Public Sub Open()
        Dim source As String = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        If Regex.IsMatch(ConnectionString, "Extended Properties=['""]?Excel", RegexOptions.IgnoreCase) Then
            Book = New XLWorkbook(source)
            [ReadOnly] = Regex.IsMatch(ConnectionString, "IMEX=1", RegexOptions.IgnoreCase)
        Else
            Db = New SqliteConnection("Data Source=" & source & ";FailIfMissing=True")
            Db.Open()
        End If
    End Sub

    Public Sub Close()
        If Db IsNot Nothing Then Db.Dispose()
        If Book IsNot Nothing Then Book.Dispose()
        Db = Nothing : Book = Nothing
    End Sub
End Class

Public Class Recordset
    Private Conn As Connection, Range As IXLRange, Lock As LockTypeEnum, FieldCount As Integer
    Friend Rows As List(Of Object()), Changed As New HashSet(Of Integer), AtEnd As Boolean

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Rows Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
        End Get
    End Property

    Public Sub Open(Source As Object, ActiveConnection As Object, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
        Conn = ActiveConnection : Lock = LockType
        Dim found As New List(Of Object())
        If Conn.Book IsNot Nothing Then
            Dim m As Match = Regex.Match(CStr(Source), "from\s*\[(.+)\$([^\]]*)\]", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ArgumentException("The Excel stand-in reads only ""select * from [Sheet$range]"": " & Source)
            Dim sheet As IXLWorksheet = Conn.Book.Worksheet(m.Groups(1).Value)
            Range = If(m.Groups(2).Value = "", sheet.RangeUsed(), sheet.Range(m.Groups(2).Value))
            If Range IsNot Nothing Then
                FieldCount = Range.ColumnCount()
                For Each row As IXLRangeRow In Range.Rows()
                    found.Add(row.Cells().Select(Function(c) CellValue(c)).ToArray())
                Next
            End If
        Else
            Using cmd As New SqliteCommand(CStr(Source), Conn.Db), reader As SqliteDataReader = cmd.ExecuteReader()
                FieldCount = reader.FieldCount
                Do While reader.Read()
                    Dim values(FieldCount - 1) As Object
                    reader.GetValues(values)
                    found.Add(values)
                Loop
            End Using
        End If
        Rows = found : Changed.Clear() : AtEnd = False
    End Sub

    ''' <summary>All records as a 0-based array (field, record), as ADO gives it.</summary>
    Public Function GetRows() As Object
        If Rows.Count = 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Dim result(FieldCount - 1, Rows.Count - 1) As Object
        For r As Integer = 0 To Rows.Count - 1
            For f As Integer = 0 To FieldCount - 1
                result(f, r) = Rows(r)(f)
            Next
        Next
        AtEnd = True
        Return result
    End Function

    Public Sub MoveFirst()
        AtEnd = False
    End Sub

    Public ReadOnly Property Fields(Index As Object) As Field
        Get
            If Rows.Count = 0 OrElse AtEnd Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return New Field(Me, CInt(Index))
        End Get
    End Property

    ''' <summary>Writes the first record's changed fields back into their cells and saves the file.</summary>
    Public Sub Update()
        If Range Is Nothing OrElse Conn.ReadOnly OrElse Lock = LockTypeEnum.adLockReadOnly OrElse Lock = LockTypeEnum.adLockUnspecified Then
            Throw New InvalidOperationException("Current Recordset does not support updating.")
        End If
        For Each f As Integer In Changed
            Range.Cell(1, f + 1).Value = XLCellValue.FromObject(Rows(0)(f))
        Next
        Conn.Book.Save()
        Changed.Clear()
    End Sub

    Public Sub Close()
        Rows = Nothing : Range = Nothing : Conn = Nothing
    End Sub

    ' An empty cell is Null, as ADO gives it; others keep their type.
    Private Shared Function CellValue(c As IXLCell) As Object
        Dim v As XLCellValue = c.Value
        Select Case v.Type
            Case XLDataType.Blank : Return DBNull.Value
            Case XLDataType.Number : Return v.GetNumber()
            Case XLDataType.Boolean : Return v.GetBoolean()
            Case XLDataType.DateTime : Return v.GetDateTime()
            Case XLDataType.TimeSpan : Return v.GetTimeSpan()
            Case Else : Return v.ToString()
        End Select
    End Function
End Class

Public Class Field
    Private ReadOnly Rs As Recordset, Index As Integer
    Friend Sub New(owner As Recordset, i As Integer)
        Rs = owner : Index = i
    End Sub

    Public Property Value As Object
        Get
            Return Rs.Rows(0)(Index)
        End Get
        Set(v As Object)
            Rs.Rows(0)(Index) = v : Rs.Changed.Add(Index)
        End Set
    End Property
End Class

' Access's CStr() for SQL such as "where cstr(F)= 'x'": a value as text, as VB's CStr gives it.
<SqliteFunction(Name:="cstr", Arguments:=1, FuncType:=FunctionType.Scalar)>
Friend Class CStrFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Return CStr(args(0))
    End Function
End Class
