Public Class MyDataTests
    ' An SQLite file stands in for the .accdb (see stubs/ADODB).
    Private Shared Function NewDb() As String
        Dim db As String = Path.Combine(NewFolder(), "parts.accdb")
        Using conn As New SqliteConnection("Data Source=" & db)
            conn.Open()
            Using cmd As New SqliteCommand("create table Parts(Code integer, Name text); insert into Parts values (12, 'bolt'), (7, 'nut'), (30, 'hook')", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return db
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
        ' No mode: every row.
        Assert.Equal(New Object(,) {{"bolt", "nut", "hook"}}, d.GetAccessData(db, "Parts", "Name"))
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
End Class
