' Stand-in for OleDb (System.Data.OleDb, which Mono leaves unimplemented) with the provider
' Microsoft.ACE.OLEDB.12.0. Only what ZENSATEC's MyData and its callers use. The Access engine
' can't be had, so an SQLite database file stands in for the .accdb and the SQL is handed on to
' SQLite (Mono.Data.Sqlite), as in stubs/ADODB:
' - Only Data Source counts in the connection string (SQLite has no password).
' - Parameters are bound to the "?" in the SQL by position, not by name; those beyond the "?"s
'   are ignored, and a value is bound as its own type.
' - A reader holds all its rows once executed, so that one left open locks nothing.
' - Access's SQL that SQLite doesn't take is turned into SQLite's: SELECT TOP n, DELETE * FROM,
'   "select * into [B] from [A]" (B gets A's columns and their types, no keys), and a primary key
'   added to a table or a unique index, which become a unique index named after its table too
'   (Access's index names are per table, SQLite's per database); Null is not refused by them.
' These classes stand in the global namespace: MyData's unqualified names find them before its
' Imports System.Data.OleDb.

Public Enum OleDbType
    SmallInt = 2
    [Integer] = 3
    [Single] = 4
    [Double] = 5
    [Date] = 7
    [Boolean] = 11
    [Variant] = 12
    BigInt = 20
    Numeric = 131
    VarChar = 200
End Enum

Public Class OleDbConnection
    Friend ReadOnly Sqlite As SqliteConnection

    Public Sub New(connectionString As String)
        Dim source As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        Sqlite = New SqliteConnection("Data Source=" & source & ";FailIfMissing=True")
    End Sub

    Public ReadOnly Property State As ConnectionState
        Get
            Return Sqlite.State
        End Get
    End Property

    Public Sub Open()
        Sqlite.Open()
    End Sub

    Public Sub Close()
        Sqlite.Close()
    End Sub
End Class

Public Class OleDbCommand
    Friend ReadOnly Sqlite As New SqliteCommand
    Private Text As String, CopyOf As String, CopyTo As String

    Public ReadOnly Property Parameters As New OleDbParameterCollection(Sqlite.Parameters)

    Public Sub New()
    End Sub

    Public Sub New(sql As String, connection As OleDbConnection)
        CommandText = sql
        Sqlite.Connection = connection.Sqlite
    End Sub

    Public Property CommandText As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
            Dim into As Match = Regex.Match(value, "^\s*select\s+\*\s+into\s+(\[[^\]]+\])\s+from\s+(\[[^\]]+\])\s*$", RegexOptions.IgnoreCase)
            CopyTo = Nothing
            If into.Success Then
                CopyTo = into.Groups(1).Value : CopyOf = into.Groups(2).Value
                value = "INSERT INTO " & CopyTo & " SELECT * FROM " & CopyOf
            End If
            value = Regex.Replace(value, "^(\s*SELECT)\s+TOP\s+(\d+)(.*)$", "$1$3 LIMIT $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            value = Regex.Replace(value, "^(\s*DELETE)\s+\*", "$1", RegexOptions.IgnoreCase)
            value = Regex.Replace(value, "^\s*CREATE\s+(UNIQUE\s+)?INDEX\s+\[([^\]]+)\]\s+ON\s+\[([^\]]+)\]\s*(\(.*\))(\s*WITH\s+DISALLOW\s+NULL)?\s*$", "CREATE $1INDEX [$3.$2] ON [$3] $4", RegexOptions.IgnoreCase)
            value = Regex.Replace(value, "^\s*ALTER\s+TABLE\s+\[([^\]]+)\]\s+ADD\s+CONSTRAINT\s+\[?([^\]\s]+)\]?\s+PRIMARY\s+KEY\s*(\(.*\))\s*$", "CREATE UNIQUE INDEX [$1.$2] ON [$1] $3", RegexOptions.IgnoreCase)
            Sqlite.CommandText = value
        End Set
    End Property

    Public Function ExecuteReader() As OleDbDataReader
        CreateCopy()
        Using reader As SqliteDataReader = Sqlite.ExecuteReader()
            Return New OleDbDataReader(reader)
        End Using
    End Function

    Public Function ExecuteNonQuery() As Integer
        CreateCopy()
        Return Sqlite.ExecuteNonQuery()
    End Function

    Public Function ExecuteScalar() As Object
        CreateCopy()
        Return Sqlite.ExecuteScalar()
    End Function

    Public Sub Dispose()
        Sqlite.Dispose()
    End Sub

    ' For "select * into [B] from [A]": the table B with A's columns and their types, before the rows go in.
    Private Sub CreateCopy()
        If CopyTo Is Nothing Then Return
        Dim columns As New List(Of String)
        Using info As New SqliteCommand("PRAGMA table_info(" & CopyOf & ")", Sqlite.Connection), reader As SqliteDataReader = info.ExecuteReader()
            Do While reader.Read()
                columns.Add("[" & reader("name") & "] " & reader("type"))
            Loop
        End Using
        Using create As New SqliteCommand("CREATE TABLE " & CopyTo & " (" & Join(columns.ToArray, ", ") & ")", Sqlite.Connection)
            create.ExecuteNonQuery()
        End Using
    End Sub
End Class

Public Class OleDbParameterCollection
    Private ReadOnly Sqlite As SqliteParameterCollection

    Friend Sub New(parameters As SqliteParameterCollection)
        Sqlite = parameters
    End Sub

    Public Function Add(name As String, type As OleDbType) As DbParameter
        Dim parameter As New SqliteParameter(name)
        Sqlite.Add(parameter)
        Return parameter
    End Function
End Class

Public Class OleDbDataReader
    Private ReadOnly Names As New List(Of String), Types As New List(Of Type), Rows As New List(Of Object())
    Private Row As Integer = -1

    Friend Sub New(reader As SqliteDataReader)
        For i As Integer = 0 To reader.FieldCount - 1
            Names.Add(reader.GetName(i)) : Types.Add(reader.GetFieldType(i))
        Next
        Do While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            Rows.Add(values)
        Loop
    End Sub

    Public ReadOnly Property FieldCount As Integer
        Get
            Return Names.Count
        End Get
    End Property

    Public ReadOnly Property HasRows As Boolean
        Get
            Return Rows.Count > 0
        End Get
    End Property

    Default Public ReadOnly Property Item(i As Integer) As Object
        Get
            Return Rows(Row)(i)
        End Get
    End Property

    Public Function GetName(i As Integer) As String
        Return Names(i)
    End Function

    Public Function GetFieldType(i As Integer) As Type
        Return Types(i)
    End Function

    Public Function Read() As Boolean
        Row += 1
        Return Row < Rows.Count
    End Function

    Public Function GetValue(i As Integer) As Object
        Return Rows(Row)(i)
    End Function

    Public Function GetValues(values As Object()) As Integer
        Dim n As Integer = Math.Min(values.Length, FieldCount)
        Array.Copy(Rows(Row), values, n)
        Return n
    End Function

    Public Sub Close()
        Rows.Clear()
    End Sub
End Class

Public Class OleDbDataAdapter
    Inherits System.ComponentModel.Component
    Public Property SelectCommand As OleDbCommand
    Public Property InsertCommand As OleDbCommand
    Public Property UpdateCommand As OleDbCommand
    Public Property DeleteCommand As OleDbCommand
    Public Property MissingSchemaAction As MissingSchemaAction = MissingSchemaAction.Add

    Public Sub New()
    End Sub

    Public Sub New(sql As String, connection As OleDbConnection)
        SelectCommand = New OleDbCommand(sql, connection)
    End Sub

    Public Function Fill(table As DataTable) As Integer
        Return Adapter().Fill(table)
    End Function

    ''' <summary>Writes the table's added, changed and deleted rows through these commands, each parameter
    ''' taking its value from its SourceColumn and SourceVersion.</summary>
    Public Function Update(table As DataTable) As Integer
        Return Adapter().Update(table)
    End Function

    ' SQLite's adapter with these commands does the work.
    Private Function Adapter() As SqliteDataAdapter
        Return New SqliteDataAdapter With {.MissingSchemaAction = MissingSchemaAction, .SelectCommand = SelectCommand?.Sqlite,
            .InsertCommand = InsertCommand?.Sqlite, .UpdateCommand = UpdateCommand?.Sqlite, .DeleteCommand = DeleteCommand?.Sqlite}
    End Function
End Class
