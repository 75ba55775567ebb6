Imports System.Management
Imports System.Data.SqlClient

Imports System.IO
Imports System.Data.OleDb

Public Class MyData
    '功能：创建数据配接器，用于与datagridView绑定
    '参数：OleDbConnection-连接对象,表名称,关键字段索引，更新字段array(string)、查询要求
    Public Function CreateAdapter(ByRef conn As OleDbConnection, tbl As String, keyIndex As String) As OleDbDataAdapter
        ' Builds an adapter that only has a SelectCommand reading every column of the table. It
        ' does not open the connection; Fill opens a closed connection itself and closes it again.
        ' The table name goes into the SQL text inside brackets, as it is given.
        Dim adp As New OleDbDataAdapter

        '定义select指令
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand("SELECT * FROM [" + tbl + "]", conn)
        cmd.Parameters.Add(keyIndex, OleDbType.Integer)

        adp.SelectCommand = cmd
        '使生成 DataSet 方法加载 OleDbDataAdapter 的 MissingSchemaAction 属性被设置为 AddWithKey，以生成主键信息
        adp.MissingSchemaAction = MissingSchemaAction.AddWithKey
        cmd = Nothing

        Return adp
    End Function
    ''' <summary>
    ''' Builds a select/insert/update/delete adapter for one table. It first reads one row to learn
    ''' each column's .NET type and maps it to an OleDbType. It then writes commands with positional
    ''' ? markers from that one column dictionary. If any step throws, it shows the message and
    ''' returns Nothing, so callers must check for Nothing. updateParams is ByVal, so clearing it
    ''' here never affects the caller's array.
    ''' </summary>
    Public Function CreateAdapter(ByRef conn As OleDbConnection, tbl As String, keyIndex As String, ByVal updateParams As String(), Optional selParams As String = "") As OleDbDataAdapter
        Dim adp As OleDbDataAdapter
        ' TOP 1 is enough because only the column names and types are read here, not the data.
        Dim cmd As New OleDbCommand("SELECT TOP 1 * FROM [" + tbl + "]", conn)
        Try
            '取字段的类型，时间等特殊流程到VB，
            If conn.State = ConnectionState.Closed Then
                ' The connection opened here stays open when the method returns; it is not closed
                ' again below.
                conn.Open()
            End If
            Dim rd As OleDbDataReader
            rd = cmd.ExecuteReader

            '由于JET与VB类型不一样，已转换
            Dim field As New Dictionary(Of String, OleDbType)
            Dim iRow As UInt16
            Dim tmpStr As String, ftype As OleDbType
            For iRow = 0 To rd.FieldCount - 1
                ' Matching is on the full type name text; for example, a text column reports
                ' System.String and becomes VarChar.
                tmpStr = rd.GetFieldType(iRow).ToString
                '设置参数
                Select Case tmpStr
                    Case "System.Int16"
                        ftype = OleDbType.SmallInt
                    Case "System.Int32"
                        ftype = OleDbType.Integer
                    Case "System.Int64"
                        ftype = OleDbType.BigInt
                    Case "System.Decimal"
                        ftype = OleDbType.Numeric
                    Case "System.Single"
                        ftype = OleDbType.Single
                    Case "System.Double"
                        ftype = OleDbType.Double
                    Case "System.String"
                        ftype = OleDbType.VarChar
                    Case "System.DateTime"
                        ftype = OleDbType.Date
                    Case "System.Boolean"
                        ftype = OleDbType.Boolean
                    Case Else
                        '不支持
                        MsgBox("数据类型未处理，请联系开发人员。")
                        ' Any other type still gets a Variant entry after the message box, so the
                        ' column keeps its place in the generated column lists and parameters.
                        ftype = OleDbType.Variant
                End Select
                ' Keys are column names. A duplicate name makes Add throw, which ends in the Catch
                ' and returns Nothing.
                field.Add(rd.GetName(iRow), ftype)
            Next
            rd.Close()
            rd = Nothing
            ftype = Nothing

            '=====================================================================================================

            '定义配接器
            adp = New OleDbDataAdapter

            '定义select指令
            If selParams > "" Then
                ' selParams is pasted in verbatim as the WHERE text. The > "" test is a string
                ' comparison, so Nothing or an empty string takes the plain branch.
                cmd = New OleDbCommand("SELECT * FROM [" + tbl + "] where " + selParams, conn)
            Else
                cmd = New OleDbCommand("SELECT * FROM [" + tbl + "]", conn)
            End If
            '关键字段参数
            cmd.Parameters.Add(keyIndex, field.Item(keyIndex))


            ' The key parameter added just above gets its type from the dictionary. keyIndex must
            ' therefore be an exact column name; otherwise Item throws and the method returns
            ' Nothing.
            adp.SelectCommand = cmd

            '定义insert指令
            Dim tmpkey As String = ""
            ' For 3 columns, StrDup gives "???" and Replace changes only the first 2 marks, giving
            ' "?,?,?". The result is one marker per column, with no trailing comma.
            tmpkey = StrDup(field.Count, "?")
            tmpkey = Replace(tmpkey, "?", "?,", , field.Count - 1)
            ' The column list and the parameters below both enumerate the same dictionary, so
            ' names and ? markers line up. OLE DB binds ? by position, so parameter names are only
            ' labels.
            cmd = New OleDbCommand("INSERT INTO [" + tbl + "] (" + Join(field.Keys.ToArray, ", ") + ") VALUES (" + tmpkey + ")", conn)
            For Each element As KeyValuePair(Of String, OleDbType) In field
                ' SourceColumn makes the adapter take each value from the DataRow column of the
                ' same name when it inserts an added row.
                cmd.Parameters.Add(element.Key, element.Value).SourceColumn = element.Key
            Next
            adp.InsertCommand = cmd

            '定义update指令
            tmpkey = Join(field.Keys.ToArray, "=?,") + "=?"
            ' For columns A,B,C the SET text is "A=?,B=?,C=?". If no updateParams are given, every
            ' column takes part in the row match, giving "A=? and B=? and C=?".
            If updateParams Is Nothing Then
                updateParams = field.Keys.ToArray
            End If
            Dim Selkey As String
            Selkey = Join(updateParams, "=? and ") + "=?"
            cmd = New OleDbCommand("UPDATE [" + tbl + "] SET " + tmpkey + " WHERE " + Selkey, conn)
            ' The SET parameters are added first and the WHERE parameters after them, matching the
            ' order of the ? markers in the UPDATE text.
            For Each element As KeyValuePair(Of String, OleDbType) In field
                cmd.Parameters.Add(element.Key, element.Value).SourceColumn = element.Key
            Next
            '可能在更新时会修改updateParams对应的字段,原值也要'add原值
            For index As UInt16 = 0 To updateParams.GetUpperBound(0)
                Selkey = updateParams(index)
                ' The "old" prefix keeps these names apart from the SET parameters. Item throws if
                ' an updateParams name is not a column, which sends control to the Catch.
                With cmd.Parameters.Add("old" + Selkey, field.Item(Selkey))
                    .SourceColumn = Selkey
                    ' Original version makes the WHERE match the row as it was loaded, even when
                    ' the match columns were edited in the grid.
                    .SourceVersion = System.Data.DataRowVersion.Original
                End With
            Next
            updateParams = Nothing
            adp.UpdateCommand = cmd

            '定义delete指令
            cmd = New OleDbCommand("DELETE * FROM [" + tbl + "] WHERE [" + keyIndex + "]=?", conn)
            ' Deleted rows only keep their Original values, so the key must be read from that
            ' version. Reading the Current version of a deleted row would throw.
            With cmd.Parameters.Add(keyIndex, field.Item(keyIndex))
                .SourceColumn = keyIndex
                .SourceVersion = System.Data.DataRowVersion.Original
            End With
            adp.DeleteCommand = cmd

            '使生成 DataSet 方法加载 OleDbDataAdapter 的 MissingSchemaAction 属性被设置为 AddWithKey，以生成主键信息
            adp.MissingSchemaAction = MissingSchemaAction.AddWithKey
            cmd = Nothing
            field.Clear()
            field = Nothing

            '返回已款定的配接器
            Return adp
        Catch ex As Exception
            ' After the message the method falls through to Return Nothing; the connection may
            ' still be open at that point.
            MsgBox(ex.Message)
            cmd = Nothing
            adp = Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Opens its own ADO connection to the Access file through the ACE provider and selects rFields
    ''' from TableN. mode 0 matches cstr(FieldStr) exactly, and mode 1 matches it with LIKE; any
    ''' other mode, including the default -1, adds no WHERE. It returns Nothing, a single value, or
    ''' the whole GetRows array.
    ''' </summary>
    Public Function GetAccessData(DBPath As String, TableN As String, rFields As String, Optional FieldStr As String = "", Optional ByVal MatchValue As Object = Nothing, Optional ByVal mode As Integer = -1, Optional ByVal PSW As String = "")
        ' With Resume Next every failing statement is skipped. A failed Open leaves cnt.State at
        ' 0, so the query block below is passed over and Nothing is returned.
        On Error Resume Next
        '在Access文件里搜索符合特定条件的记录，有，返回指定字段值，无，返回nothing
        '第一个可分享的模块，1-20-2008
        Dim tmp = Nothing

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        '检查答案表是否存在
        If Not File.Exists(DBPath) Then
            MsgBox(DBPath + " 不存在！", MsgBoxStyle.Exclamation, "警告")
            Return tmp
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        '建立conn
        Dim cnt As New ADODB.Connection

        With cnt
            ' A new Connection starts closed, so this branch always runs here.
            If .State = ADODB.ObjectStateEnum.adStateClosed Then
                .Provider = "Microsoft.ACE.OLEDB.12.0;"
                '连接字符串要加上密码 2015-10-12
                .ConnectionString = "Data Source=" & DBPath & ";Jet OLEDB:Database Password=" & PSW & ";"
                .Open()
            End If
        End With

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        '建立rs
        If cnt.State > 0 Then
            Dim tSQL As String
            tSQL = "select " & rFields & " from " & TableN
            ' & "" turns a Nothing MatchValue into "". Doubling quotes keeps the value inside the
            ' quoted literal; for example, O'Neil becomes O''Neil.
            Dim safeValue As String = Replace(MatchValue & "", "'", "''")
            Select Case mode
                Case 0  '完全符合
                    ' cstr makes number or date fields compare as text; for example, a field value
                    ' 5 matches MatchValue "5".
                    tSQL += " where cstr(" & FieldStr & ")= '" & safeValue & "'"
                Case 1  '只包含
                    ' ADO goes through OLE DB, where % is the wildcard, so "ab" finds "xaby".
                    tSQL += " where " & FieldStr & " like '%" & safeValue & "%'"
            End Select

            Dim rs As New ADODB.Recordset

            '2018-10-02 数据是要即时更新的，不要游标和加锁
            rs.Open(tSQL, cnt, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)
            If rs.State > 0 Then
                '在Access文件里读取一个字段符合所有特定条件的记录值，构成数组
                Dim records As Object(,)
                ' GetRows returns a 2-D array indexed (field, row). When no row is found, GetRows
                ' fails, Resume Next skips the assignment, and records stays Nothing.
                records = rs.GetRows()

                If records IsNot Nothing Then
                    '返回'0,0'值
                    If records.Length = 1 Then
                        ' Length 1 means one field and one row, so the bare value is returned. One
                        ' field over 3 rows gives a (0..0, 0..2) array instead.
                        tmp = records(0, 0)
                    Else
                        tmp = records
                    End If
                End If

                '关闭记录集
                rs.Close()
                rs = Nothing
            End If

        End If
        '关闭连接
        cnt.Close()
        cnt = Nothing

        Return tmp
    End Function

    '在表SelectTBL里，找到所有符合条件的记录，返回所有特定字段值到List中，并返回
    Public Function GetFieldsData(oneConn As OleDbConnection, tblName As String, fields As String, Optional ByVal table As DataTable = Nothing) As Object
        ' Remembers whether the connection was closed on entry, so it is only closed again in that
        ' case; a caller's open connection stays open.
        Dim iniOpen = oneConn.State
        If iniOpen = ConnectionState.Closed Then
            oneConn.Open()
        End If

        '读取指定表
        Dim tmpSTR As String, cmdCommand As OleDbCommand, rd As OleDbDataReader

        tmpSTR = "select " & fields & " from [" & tblName & "]"
        cmdCommand = New OleDbCommand(tmpSTR, oneConn)
        rd = cmdCommand.ExecuteReader


        '先判断字段数和类型，如果只有1－a sub list, if more than 1 -a dic.
        Dim FieldCount As UInt16, f1type As String, f2type As String, retRecords As Object
        ' This counts commas, not fields: "a" gives 0, "a,b" gives 1, "a,b,c" gives 2. A value of
        ' 1 therefore means two fields and a Dictionary from the first field to the second. Any
        ' other value builds a List of only the first field.
        FieldCount = Split(fields, ",").Count - 1

        f1type = rd.GetFieldType(0).ToString
        f2type = ""
        retRecords = Nothing
        If FieldCount = 1 Then
            f2type = rd.GetFieldType(1).ToString
            retRecords = New Dictionary(Of Object, Object)
        Else
            ' The list's element type follows the first column; any type not named here gets a
            ' Boolean list.
            Select Case f1type
                Case "System.String"
                    retRecords = New List(Of String)
                Case "System.Int16"
                    retRecords = New List(Of Int16)
                Case "System.Int32"
                    retRecords = New List(Of Int32)
                Case "System.Int64"
                    retRecords = New List(Of Int64)
                Case "System.Single"
                    retRecords = New List(Of Single)
                Case "System.Double"
                    retRecords = New List(Of Double)
                Case "System.Decimal"
                    retRecords = New List(Of Decimal)
                Case "System.DateTime"
                    retRecords = New List(Of DateTime)
                Case Else
                    retRecords = New List(Of Boolean)
            End Select
        End If

        Dim tmpStr1, tmpStr2
        While rd.Read
            '字段1如果是字符，全部转为大写
            If f1type = "System.String" Then
                tmpStr1 = UCase(rd.Item(0))
            Else
                tmpStr1 = rd.Item(0)
            End If
            If FieldCount = 1 Then
                ' String values on both sides are upper-cased before Add. Rows keyed "abc" and
                ' "ABC" therefore collide, and the Dictionary Add throws on the second one.
                If f2type = "System.String" Then
                    tmpStr2 = UCase(rd.Item(1))
                Else
                    tmpStr2 = rd.Item(1)
                End If
                '需要两个值的情况
                retRecords.add(tmpStr1, tmpStr2)
            Else
                retRecords.Add(tmpStr1)
            End If
        End While
        rd.Close()
        rd = Nothing
        '如果FieldCount大于1，还要准备一个table出来，绑定到了gridview里，方便指定定位，否则menu的datasource要用一个datarelation定位，用datatable
        If FieldCount > 1 AndAlso table IsNot Nothing Then
            ' The same select runs a second time, and Fill adds its rows to the caller's table.
            ' This only happens for three or more fields, when a table is given.
            Dim cmdAdapter As New OleDbDataAdapter("select " & fields & " from [" & tblName & "]", oneConn)
            cmdAdapter.Fill(table)
        End If

        If iniOpen = ConnectionState.Closed Then
            oneConn.Close()
        End If

        Return retRecords
    End Function

    '获取，插入，更新，删除记录，应用于msAccess,不应用于SqlDataBase
    'what,  0-Return if records exist, True/False
    '       1-Return one Column values, List(Of Object)
    '       2-Return two Columns values, Dictionary(Of String, Object)
    '       3-Return one record, Object()
    '       4-Return records, DataTable
    '       5-Return records count, Integer
    '       7=Return one Column max, Object
    '       8-Return the reader itself,  OleDbDataReader
    Public Function RecordMethod(action As UInt16, ByVal oneConn As OleDbConnection, ByVal tblName As String, fields As String, ByVal content1 As String, Optional ByVal content2 As String = "", Optional ByVal what As UInt16 = 0)
        '0-查询 1-插入 4-更新 其他-删除

        '2019-05-22  修改，可以提取一列max数据

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        '查询符合要求的记录，构成一个列表，并返回到大list中
        '2019-02-23, 增加返回reader本身，在主调方关闭connection
        Dim result = Nothing
        ' Opens the connection if needed but never closes it, so the caller owns it. With what = 8
        ' the caller must also close the returned reader.
        If oneConn.State = ConnectionState.Closed Then
            oneConn.Open()
        End If

        '删除，修改，查询等几种，流程相似。
        Dim tmpSTR As String = ""
        Dim cmdCommand As New OleDbCommand

        Select Case action
            Case 0  '查询
                Dim rd As OleDbDataReader        '记录读取器

                If content1 > "" Then
                    ' content1 is raw WHERE text. For what = 5, COUNT(*) replaces the field list,
                    ' so the field list is ignored.
                    tmpSTR = "Select " + If(what = 5, "COUNT(*)", fields) + " from [" + tblName + "] where " + content1
                Else
                    '所有记录
                    If what = 5 Then
                        tmpSTR = "SELECT COUNT(*) FROM [" + tblName + "]"
                    Else
                        tmpSTR = "Select " + fields + " from [" + tblName + "]"
                    End If
                End If
                If what = 4 Then
                    '2016-04-15 不用由database到handle,放在这直接过版
                    Try
                        Dim adapter As New OleDbDataAdapter(tmpSTR, oneConn)
                        Dim table As New DataTable
                        ' Any Fill error is swallowed, and result stays Nothing.
                        adapter.Fill(table)
                        adapter.Dispose()
                        result = table.Copy
                        table.Dispose()
                        table = Nothing
                    Catch ex As Exception

                    End Try
                ElseIf what = 5 Then
                    cmdCommand = New OleDbCommand(tmpSTR, oneConn)
                    Try
                        ' If the count query fails, 0 is returned instead of Nothing.
                        result = cmdCommand.ExecuteScalar()
                    Catch ex As Exception
                        result = 0
                    End Try
                Else
                    cmdCommand = New OleDbCommand(tmpSTR, oneConn)
                    '方法里已open connection
                    Try
                        rd = cmdCommand.ExecuteReader

                        ' Only what = 0 gets a value when there are no rows (False); every other
                        ' mode then returns Nothing.
                        If rd.HasRows Then
                            If what = 0 Then
                                result = True
                            ElseIf what = 1 Then
                                result = New List(Of Object)
                                While rd.Read
                                    result.Add(rd.GetValue(0))
                                End While
                            ElseIf what = 7 Then  '求max
                                Dim tempList As New List(Of Object)
                                While rd.Read
                                    tempList.Add(rd.GetValue(0))
                                End While
                                ' The max is taken in memory after reading every value of the
                                ' first column; for example, values 3, 9 and 4 give 9.
                                result = tempList.Max()
                                tempList.Clear()
                                tempList = Nothing
                            ElseIf what = 2 Then
                                result = New Dictionary(Of Object, Object)
                                '逐按读取，添加到lst后返回
                                While rd.Read
                                    ' Keys are the first column's ToString, so 1 and "1" become
                                    ' the same key. A duplicate key throws, and the Catch returns
                                    ' Nothing.
                                    result.Add(rd.GetValue(0).ToString, rd.GetValue(1))
                                End While
                            ElseIf what = 3 Then
                                '仅返回单行记录
                                Dim tmpArr(rd.FieldCount - 1)
                                ' Only the first row is read into the array, which has one slot
                                ' per column.
                                rd.Read()
                                rd.GetValues(tmpArr)
                                result = tmpArr
                                tmpArr = Nothing
                            ElseIf what = 8 Then
                                ' Returns while the reader is still open; it is not closed here,
                                ' and this path skips the command disposal below.
                                Return rd
                            Else
                                ' Any what value not handled above, such as 6, returns the first
                                ' column of the first row.
                                rd.Read()
                                result = rd.GetValue(0)
                            End If
                        Else
                            If what = 0 Then
                                result = False
                            End If
                        End If
                        rd.Close()
                        rd = Nothing
                    Catch ex As Exception
                        If rd IsNot Nothing Then rd.Close()
                        result = Nothing
                    End Try
                End If
                ''''''''''''''''''''''''''''''''''''''''''''''''''
            Case 1  '插入,插入失败时再更新

                ' content1 holds the SQL literals in the same order as fields, for example fields
                ' "Name,Age" with content1 "'Li, Hua',30".
                tmpSTR = "Insert into [" & tblName & "] (" & fields & ") values (" & content1 & ")"
                cmdCommand = New OleDbCommand(tmpSTR, oneConn)
                result = True
                Try
                    cmdCommand.ExecuteNonQuery()
                Catch ex As Exception
                    If content2 > "" Then
                        '已重复，要update,content2-keyfield=?

                        Dim updateData As String = "", updateFields() As String, updateValues() As String
                        updateFields = Split(fields, ",")
                        ' The regex splits only on commas followed by an even number of quotes, so
                        ' commas inside quoted text survive. "'Li, Hua',30" becomes "'Li, Hua'"
                        ' and "30", and the SET text becomes "Name='Li, Hua',Age=30".
                        updateValues = Regex.Split(content1, ",(?=(?:[^']*'[^']*')*[^']*$)")
                        Dim i As UInt16
                        For i = 0 To UBound(updateFields)
                            updateData += "," + updateFields(i) + "=" + updateValues(i)
                        Next
                        ' Mid from position 2 drops the leading comma that the loop adds before
                        ' the first pair.
                        updateData = Mid(updateData, 2)
                        updateFields = Nothing
                        updateValues = Nothing

                        Dim tmpSTR2 As String
                        tmpSTR2 = "Update [" & tblName & "] set " & updateData & " where " & content2
                        cmdCommand.CommandText = tmpSTR2
                        Try
                            ' Any insert error leads here, not only a duplicate key. An update
                            ' that touches no row also counts as failure.
                            If cmdCommand.ExecuteNonQuery() = 0 Then result = False
                        Catch ex2 As Exception
                            result = False
                        End Try
                    Else
                        result = False
                    End If
                End Try

            Case 4   '更新,更新失败时再插入
                Dim updateData2 As String = ""
                Dim updateFields2() As String = Split(fields, ",")
                Dim updateValues2() As String = Regex.Split(content1, ",(?=(?:[^']*'[^']*')*[^']*$)")
                Dim i2 As UInt16
                ' Each field needs a matching value. A shorter value list raises
                ' IndexOutOfRangeException here, outside any Try.
                For i2 = 0 To UBound(updateFields2)
                    updateData2 += "," + updateFields2(i2) + "=" + updateValues2(i2)
                Next
                updateData2 = Mid(updateData2, 2)
                updateFields2 = Nothing
                updateValues2 = Nothing
                tmpSTR = "Update [" & tblName & "] set " & updateData2 & " where " & content2
                cmdCommand = New OleDbCommand(tmpSTR, oneConn)
                result = True
                Try
                    ' Zero affected rows is turned into an exception so that it takes the same
                    ' insert path as a failed update.
                    If cmdCommand.ExecuteNonQuery() = 0 Then Throw New DataException("No record where " & content2)
                Catch ex As Exception
                    Dim tmpSTR2 As String
                    ' The insert reuses fields and content1; content2 is only used as the update's
                    ' WHERE text.
                    tmpSTR2 = "Insert into [" & tblName & "] (" & fields & ") values (" & content1 & ")"
                    cmdCommand.CommandText = tmpSTR2
                    Try
                        cmdCommand.ExecuteNonQuery()
                    Catch ex2 As Exception
                        result = False
                    End Try
                End Try

            Case Else
                ' content1 is the whole WHERE text. An empty content1 leaves a bare "where", which
                ' fails and gives False.
                tmpSTR = "Delete from [" & tblName & "] where " & content1
                cmdCommand = New OleDbCommand(tmpSTR, oneConn)
                Try
                    cmdCommand.ExecuteNonQuery()
                    result = True
                Catch ex As Exception
                    result = False
                End Try
        End Select
        ' Only the command is disposed; the connection is left in whatever state this method put
        ' it in.
        cmdCommand.Dispose()
        cmdCommand = Nothing
        Return result
    End Function
    '创建表等,创建后打开
    Public Function TableMethod(ByVal what As UInt16, ByRef oneConn As OleDbConnection, tblName1 As String, Optional tblName2 As String = "", Optional indexFied1 As String = "", Optional indexField2 As String = "") As Boolean
        '0 检查tablename1是否存在 1 生成另一个表，包括索引,不删除原表，可因重复而生成不了，返回false 2 删除表 3 生成另一个表，包括索引后删除原表

        Dim result = False
        ' A connection opened here is left open for the caller.
        If oneConn.State = ConnectionState.Closed Then
            oneConn.Open()
        End If
        Dim tmpSTR As String
        Dim cmdCommand As New OleDbCommand
        '''''''''''''''''''''''''''''''''''''
        '检查表是否存在
        If what = 0 Then
            tmpSTR = "select * from [" + tblName1 + "]"
            cmdCommand = New OleDbCommand(tmpSTR, oneConn)
            Try
                ' Existence is tested by running a select on the table, so any error, not only a
                ' missing table, gives False.
                cmdCommand.ExecuteReader().Close()
                result = True
            Catch ex As Exception

            End Try
            '''''''''''''''''''''''''''''''''''''''
            '备份表，创建表和索引
        ElseIf what = 1 OrElse what = 3 Then
            ' SELECT INTO copies the columns and rows into a new table. It fails if tblName2
            ' already exists, which shows the message and returns False.
            tmpSTR = "select * into [" + tblName2 + "] from [" + tblName1 + "]"
            cmdCommand = New OleDbCommand(tmpSTR, oneConn)
            Try
                cmdCommand.ExecuteReader.Close()
                '设置第一个primary index，取消重复检查

                If indexFied1 > "" Then
                    ' The constraint takes the same name as the field, so that name must not
                    ' already be used as an object name in the database.
                    tmpSTR = "ALTER TABLE [" + tblName2 + "] ADD Constraint " + indexFied1 + " PRIMARY KEY(" + indexFied1 + ")"
                    cmdCommand.CommandText = tmpSTR
                    cmdCommand.ExecuteNonQuery()
                End If

                If indexField2 > "" Then
                    ' DISALLOW NULL makes the index reject empty values as well as duplicates.
                    tmpSTR = "Create UNIQUE INDEX [" + indexField2 + "] on [" + tblName2 + "] ([" + indexField2 + "]) WITH DISALLOW NULL"
                    cmdCommand.CommandText = tmpSTR
                    cmdCommand.ExecuteNonQuery()
                End If

                ' The source table is dropped only after the copy and both indexes succeed. For
                ' what = 3, True also requires the drop to succeed, though the new table exists
                ' either way.
                If what = 3 Then
                    tmpSTR = "DROP TABLE [" + tblName1 + "]"
                    cmdCommand.CommandText = tmpSTR
                    Try
                        cmdCommand.ExecuteNonQuery()
                        result = True
                    Catch ex As Exception

                    End Try
                Else
                    result = True
                End If


            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '删除表
        ElseIf what = 2 Then
            ' Any drop error, such as a missing or locked table, is swallowed and gives False.
            tmpSTR = "DROP TABLE [" + tblName1 + "]"
            cmdCommand = New OleDbCommand(tmpSTR, oneConn)
            Try
                cmdCommand.ExecuteNonQuery()
                result = True
            Catch ex As Exception

            End Try
        End If

        cmdCommand = Nothing
        ' A what value above 3 runs no command and returns False.
        Return result
    End Function


End Class
