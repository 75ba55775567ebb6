Public Class MyDataTests
    ' An SQLite file stands in for the .accdb (see stubs/ADODB and stubs/OleDb).
    Private Shared Function NewDb() As String
        Dim db As String = Path.Combine(NewFolder(), "parts.accdb")
        Using conn As New SqliteConnection("Data Source=" & db)
            conn.Open()
            Using cmd As New SqliteCommand("create table Parts(Code integer primary key, Name text, Qty integer, Price double); insert into Parts values (12, 'bolt', 100, 0.5), (7, 'nut', 250, 0.2), (30, 'hook', 40, 1.5)", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return db
    End Function

    Private Shared Function Connect(db As String) As OleDbConnection
        Return New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & db & ";Jet OLEDB:Database Password=pw;")
    End Function

    ' A table's rows as the file holds them, in key order.
    Private Shared Function Rows(db As String, Optional table As String = "Parts") As String()
        Dim found As New List(Of String)
        Using conn As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand("select * from [" & table & "] order by 1", conn)
            conn.Open()
            Using reader = cmd.ExecuteReader()
                Do While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    found.Add(String.Join(" ", values))
                Loop
            End Using
        End Using
        Return found.ToArray()
    End Function

    <Fact>
    Sub GetAccessData_ReadsOneValueOrAllMatches()
        Dim db As String = NewDb(), d As New ZENSATEC.MyData
        ' Mode 0 matches the field's text exactly (cstr of a number), with or without a password.
        Assert.Equal("bolt", d.GetAccessData(db, "Parts", "Name", "Code", 12, 0, "pw"))
        Assert.Equal("nut", d.GetAccessData(db, "[Parts]", "Name", "Code", "7", 0))
        ' Mode 1 keeps the rows that contain the value; several give a (field, row) array.
        Dim rows As Object(,) = d.GetAccessData(db, "Parts", "Name, Code", "Name", "o", 1)
        Assert.Equal(New Object(,) {{"bolt", "hook"}, {12L, 30L}}, rows)
        ' No mode: every row, in key order.
        Assert.Equal(New Object(,) {{"nut", "bolt", "hook"}}, d.GetAccessData(db, "Parts", "Name"))
    End Sub

    <Fact>
    Sub GetAccessData_NoMatchOrNoFileGivesNothing()
        Dim db As String = NewDb(), d As New ZENSATEC.MyData
        Assert.Null(d.GetAccessData(db, "Parts", "Name", "Name", "o'x", 1))
        Assert.Null(d.GetAccessData(db, "Parts", "Name", "Code", 1, 0))
        Dim result As Object = 1
        Dim titles = CloseBoxes(Sub() result = d.GetAccessData(db & ".none", "Parts", "Name"))
        Assert.Null(result)
        Assert.Equal({"警告"}, titles)
    End Sub

    <Fact>
    Sub CreateAdapter_FillsATableAndWritesItsChangesBack()
        Dim db As String = NewDb(), d As New ZENSATEC.MyData, conn = Connect(db), t As New DataTable
        Dim adp = NoBox(Function() d.CreateAdapter(conn, "Parts", "Code", Nothing))
        Assert.Equal(3, adp.Fill(t))
        Assert.Equal("Code", t.PrimaryKey.Single().ColumnName)
        t.Rows.Find(7L)("Name") = "nut M8"
        t.Rows.Add(44, "washer", 500, 0.1)
        t.Rows.Find(30L).Delete()
        adp.Update(t)
        Assert.Equal({"7 nut M8 250 0.2", "12 bolt 100 0.5", "44 washer 500 0.1"}, Rows(db))
        ' Only the rows asked for; the key alone finds the row to update.
        db = NewDb() : conn = Connect(db) : t = New DataTable
        adp = NoBox(Function() d.CreateAdapter(conn, "Parts", "Code", {"Code"}, "Qty > 50"))
        adp.Fill(t)
        Assert.Equal({7L, 12L}, t.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("Code"))))
        t.Rows.Find(12L)("Qty") = 90
        adp.Update(t)
        Assert.Equal({"7 nut 250 0.2", "12 bolt 90 0.5", "30 hook 40 1.5"}, Rows(db))
        ' The short form fills, with the key.
        t = New DataTable
        Assert.Equal(3, d.CreateAdapter(conn, "Parts", "Code").Fill(t))
        Assert.Equal("Code", t.PrimaryKey.Single().ColumnName)
        ' A missing table: a message box and Nothing.
        Dim missing As Object = 1
        Assert.Single(CloseBoxes(Sub() missing = d.CreateAdapter(conn, "None", "Code", Nothing)))
        Assert.Null(missing)
    End Sub

    <Fact>
    Sub GetFieldsData_OneFieldAListTwoADictionaryMoreAlsoATable()
        Dim d As New ZENSATEC.MyData, conn = Connect(NewDb()), t As New DataTable
        ' Text is upper-cased; rows come in key order. A closed connection is closed again.
        Assert.Equal({"NUT", "BOLT", "HOOK"}, CType(d.GetFieldsData(conn, "Parts", "Name"), List(Of String)))
        Assert.Equal({0.2, 0.5, 1.5}, CType(d.GetFieldsData(conn, "Parts", "Price"), List(Of Double)))
        Dim two As Dictionary(Of Object, Object) = d.GetFieldsData(conn, "Parts", "Code,Name")
        Assert.Equal({"NUT", "BOLT", "HOOK"}, {two(7L), two(12L), two(30L)})
        Assert.Equal(3, two.Count)
        Assert.Equal(ConnectionState.Closed, conn.State)
        ' An open one stays open.
        conn.Open()
        Assert.Equal({7L, 12L, 30L}, CType(d.GetFieldsData(conn, "Parts", "Code,Name,Qty", t), List(Of Long)))
        Assert.Equal({3, 3}, {t.Rows.Count, t.Columns.Count})
        Assert.Equal(ConnectionState.Open, conn.State)
        ' Without a table, only the list.
        Assert.Equal({7L, 12L, 30L}, CType(d.GetFieldsData(conn, "Parts", "Code,Name,Qty"), List(Of Long)))
    End Sub

    <Fact>
    Sub RecordMethod_QueriesInsertsUpdatesAndDeletes()
        Dim db As String = NewDb(), d As New ZENSATEC.MyData, conn = Connect(db)
        Assert.True(d.RecordMethod(0, conn, "Parts", "*", "Code=7"))
        Assert.False(d.RecordMethod(0, conn, "Parts", "*", "Code=99"))
        Assert.Equal(New Object() {"nut", "bolt", "hook"}, CType(d.RecordMethod(0, conn, "Parts", "Name", "", , 1), List(Of Object)))
        Dim two As Dictionary(Of Object, Object) = d.RecordMethod(0, conn, "Parts", "Code,Name", "", , 2)
        Assert.Equal(New Object() {"nut", "bolt", "hook"}, {two("7"), two("12"), two("30")})
        Assert.Equal(New Object() {12L, "bolt", 100L, 0.5}, d.RecordMethod(0, conn, "Parts", "*", "Code=12", , 3))
        Dim table As DataTable = d.RecordMethod(0, conn, "Parts", "Code,Name", "Qty>50", , 4)
        Assert.Equal({"7 nut", "12 bolt"}, table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
        Assert.Equal(3L, d.RecordMethod(0, conn, "Parts", "*", "", , 5))
        Assert.Equal(2L, d.RecordMethod(0, conn, "Parts", "Name", "Qty>50", , 5))
        Assert.Equal(250L, d.RecordMethod(0, conn, "Parts", "Qty", "", , 7))
        Dim reader = d.RecordMethod(0, conn, "Parts", "Name", "Code=30", , 8)
        Assert.True(reader.Read())
        Assert.Equal("hook", reader.Item(0))
        ' Insert; with a key taken, the row of content2 is updated instead.
        Assert.True(d.RecordMethod(1, conn, "Parts", "Code,Name,Qty,Price", "50,'pin',10,0.05"))
        Assert.True(d.RecordMethod(1, conn, "Parts", "Code,Name,Qty,Price", "7,'nut M6',260,0.25", "Code=7"))
        Assert.True(d.RecordMethod(4, conn, "Parts", "Qty", "300", "Code=12"))
        ' A taken key with no content2 fails; an update that finds no row inserts instead.
        Assert.False(d.RecordMethod(1, conn, "Parts", "Code,Name", "12,'x'"))
        Assert.True(d.RecordMethod(4, conn, "Parts", "Code,Name,Qty,Price", "60,'peg',5,0.1", "Code=60"))
        Assert.True(d.RecordMethod(2, conn, "Parts", "", "Code=30"))
        Assert.False(d.RecordMethod(2, conn, "None", "", "Code=30"))
        Assert.Equal({"7 nut M6 260 0.25", "12 bolt 300 0.5", "50 pin 10 0.05", "60 peg 5 0.1"}, Rows(db))
    End Sub

    <Fact>
    Sub TableMethod_ChecksCopiesWithKeysAndDropsTables()
        Dim db As String = NewDb(), d As New ZENSATEC.MyData, conn = Connect(db)
        Assert.True(d.TableMethod(0, conn, "Parts"))
        Assert.False(d.TableMethod(0, conn, "None"))
        ' A copy with keys on Code and Name refuses a taken Code or Name; the table copied stays.
        Assert.True(NoBox(Function() d.TableMethod(1, conn, "Parts", "Parts2", "Code", "Name")))
        For Each values As String In {"7,'pin'", "9,'bolt'", "9,'pin'"}
            d.RecordMethod(1, conn, "Parts2", "Code,Name", values)
        Next
        Assert.Equal({"7 nut 250 0.2", "9 pin  ", "12 bolt 100 0.5", "30 hook 40 1.5"}, Rows(db, "Parts2"))
        Assert.Equal(3, Rows(db).Length)
        ' Onto a table that exists: a message box and False.
        Dim again As Boolean = True
        Assert.Single(CloseBoxes(Sub() again = d.TableMethod(1, conn, "Parts", "Parts2", "Code")))
        Assert.False(again)
        ' A copy that drops the table copied; its key's name is free on another table.
        Assert.True(NoBox(Function() d.TableMethod(3, conn, "Parts", "Parts3", "Code")))
        d.RecordMethod(1, conn, "Parts3", "Code,Name", "7,'pin'")
        Assert.Equal({"7 nut 250 0.2", "12 bolt 100 0.5", "30 hook 40 1.5"}, Rows(db, "Parts3"))
        Assert.False(d.TableMethod(0, conn, "Parts"))
        Assert.True(d.TableMethod(2, conn, "Parts2"))
        Assert.False(d.TableMethod(2, conn, "None"))
        Assert.False(d.TableMethod(0, conn, "Parts2"))
        Assert.True(d.TableMethod(0, conn, "Parts3"))
    End Sub
End Class
