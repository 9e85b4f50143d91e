' The jobs of clsPGConnection against the PostgreSQL server named by the environment variable WELVIVEL_PG.
' Test data goes in through the library's own GenerateInsertQuery.
Public Class clsPGConnectionTests

    ''' <summary>
    ''' Every test reads the server from this variable, so without it each test fails at its
    ''' constructor call.
    ''' </summary>
    Private ReadOnly ConnectionString As String = Environment.GetEnvironmentVariable("WELVIVEL_PG")

    ' A table item(id, name, qty, active), dropped first when it is there.
    Private Function NewTable(ByVal pg As clsPGConnection, ByVal table As String) As String
        ' Dropping the table first lets each run start from an empty table whose serial ids begin
        ' at 1, which the insert test relies on when it expects the returned id to be 1.
        pg.ExecuteQuery("DROP TABLE IF EXISTS " & table & "; CREATE TABLE " & table & " (id serial PRIMARY KEY, name text, qty integer, active boolean)", pg.Conn)
        Return table
    End Function

    ''' <summary>
    ''' The row sits in a fresh table with only name and qty, so generated inserts leave id to the
    ''' serial default and active to null; a Nothing value is stored as DBNull.
    ''' </summary>
    Private Function Row(ByVal name As Object, ByVal qty As Object) As DataRow
        Dim dt As New DataTable
        dt.Columns.Add("name", GetType(String))
        dt.Columns.Add("qty", GetType(Integer))
        Return dt.Rows.Add(name, qty)
    End Function

    ' Inserts a row through the library.
    Private Sub Insert(ByVal pg As clsPGConnection, ByVal table As String, ByVal name As Object, ByVal qty As Object)
        pg.ExecuteQuery(pg.GenerateInsertQuery(Row(name, qty), table), pg.Conn)
    End Sub

    Private Function Count(ByVal pg As clsPGConnection, ByVal table As String) As Long
        ' count(*) arrives as a bigint, which is why the callers compare the result with Long
        ' literals such as 1L.
        Return pg.GetSingleData("SELECT count(*) FROM " & table)
    End Function

    <Fact>
    Public Sub Connect_OpensItsOwnConnectionOrTakesTheCallers()
        ' The string constructor is expected to leave the connection open, and the connection
        ' constructor to reuse the very object passed in.
        Dim pg As New clsPGConnection(ConnectionString)
        Assert.Equal(ConnectionState.Open, pg.Conn.State)
        Dim taken As New clsPGConnection(pg.Conn)
        Assert.Same(pg.Conn, taken.Conn)
    End Sub

    <Fact>
    Public Sub ReturnRecord_GivesTheFirstRowOrNothing()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "record_item")
        Insert(pg, table, "first", 1)
        Insert(pg, table, "second", 2)
        ' Only the first row of the two ordered by id comes back, and the connection is expected
        ' to be closed again afterwards.
        Assert.Equal("first", CStr(pg.ReturnRecord("SELECT name FROM " & table & " ORDER BY id")("name")))
        Assert.Equal(ConnectionState.Closed, pg.Conn.State)
        ' Both a query with no rows and one with a syntax error are expected to give Nothing
        ' rather than an exception.
        Assert.Null(pg.ReturnRecord("SELECT name FROM " & table & " WHERE false"))
        Assert.Null(pg.ReturnRecord("SELEC name FROM " & table))
    End Sub

    <Fact>
    Public Sub ReturnData_GivesTheValueTypedEmptyForNullAndThrowsOnABadQuery()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "data_item")
        Insert(pg, table, Nothing, 3)
        ' A null text value is expected to come back as "", a missing row for Integer as 0, and
        ' the never-set boolean column active as False; an unknown column throws, unlike
        ' ReturnRecord.
        Assert.Equal(3, CInt(pg.ReturnData("SELECT qty FROM " & table, GetType(Integer))))
        Assert.Equal(Of Object)("", pg.ReturnData("SELECT name FROM " & table, GetType(String)))
        Assert.Equal(Of Object)(0, pg.ReturnData("SELECT qty FROM " & table & " WHERE false", GetType(Integer)))
        Assert.Equal(Of Object)(False, pg.ReturnData("SELECT active FROM " & table, GetType(Boolean)))
        Assert.ThrowsAny(Of Exception)(Function() pg.ReturnData("SELECT nothere FROM " & table, GetType(Integer)))
        ' trans starts as Nothing and is passed ByRef, so with the begin flag True the call fills
        ' it. TransCommit with False then rolls back, and a count of 1 shows that only the row
        ' with qty 3 remains.
        Dim own As New PgSqlConnection With {.ConnectionString = ConnectionString}
        own.Open()
        Dim trans As PgSqlTransaction = Nothing
        pg.ReturnData(pg.GenerateInsertQuery(Row("undone", 1), table), GetType(Integer), trans, True, own)
        pg.TransCommit(trans, False, own)
        Assert.Equal(1L, Count(pg, table))
    End Sub

    <Fact>
    Public Sub GetSingleData_GivesTheValueAsTheServerSendsIt()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "single_item")
        Insert(pg, table, Nothing, 4)
        Assert.Equal(Of Object)(4, pg.GetSingleData("SELECT qty FROM " & table))
        Assert.Equal(Of Object)(DBNull.Value, pg.GetSingleData("SELECT name FROM " & table))
    End Sub

    <Fact>
    Public Sub ExecuteQuery_RunsTheStatementOnTheGivenConnectionAndThrowsOnABadOne()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "execute_item")
        ' ExecuteQuery is expected to return True on success and to pass a server error on to the
        ' caller.
        Assert.True(pg.ExecuteQuery(pg.GenerateInsertQuery(Row("pen", 5), table), pg.Conn))
        Assert.Equal(Of Object)("pen", pg.ReturnData("SELECT name FROM " & table, GetType(String)))
        Assert.ThrowsAny(Of Exception)(Function() pg.ExecuteQuery("INSERT INTO nothere DEFAULT VALUES", pg.Conn))
        ' This connection is never opened here, so ExecuteQuery has to open it itself before it
        ' can begin the transaction.
        Dim own As New PgSqlConnection With {.ConnectionString = ConnectionString}
        Dim trans As PgSqlTransaction = Nothing
        pg.ExecuteQuery(pg.GenerateInsertQuery(Row("undone", 6), table), own, trans, True)
        pg.TransCommit(trans, False, own)
        Assert.Equal(1L, Count(pg, table))
    End Sub

    <Fact>
    Public Sub Executecommand_RunsThePreparedCommandOptionallyInATransactionAndThrowsOnABadOne()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "command_item")
        ' The command carries only its text; the connection, and on the second call the new
        ' transaction, are supplied by Executecommand.
        pg.Executecommand(New PgSqlCommand With {.CommandText = pg.GenerateInsertQuery(Row("kept", 1), table)}, pg.Conn)
        Dim own As New PgSqlConnection With {.ConnectionString = ConnectionString}
        Dim trans As PgSqlTransaction = Nothing
        pg.Executecommand(New PgSqlCommand With {.CommandText = pg.GenerateInsertQuery(Row("undone", 2), table)}, own, trans, True)
        Assert.NotNull(trans)
        pg.TransCommit(trans, False, own)
        ' string_agg joins the names of all rows, so "kept" alone proves that the "undone" insert
        ' was rolled back.
        Assert.Equal(Of Object)("kept", pg.ReturnData("SELECT string_agg(name, ',') FROM " & table, GetType(String)))
        Assert.ThrowsAny(Of Exception)(Sub() pg.Executecommand(New PgSqlCommand With {.CommandText = "DELETE FROM nothere"}, pg.Conn))
    End Sub

    <Fact>
    Public Sub TransCommit_CommitsOrRollsBackATransactionBegunByAJob()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "trans_item")
        Dim trans As PgSqlTransaction = Nothing
        ' True as the second argument of TransCommit commits, and the connection is expected to be
        ' closed after it.
        pg.ExecuteQuery(pg.GenerateInsertQuery(Row("committed", 1), table), pg.Conn, trans, True)
        pg.TransCommit(trans, True, pg.Conn)
        Assert.Equal(ConnectionState.Closed, pg.Conn.State)

        trans = Nothing
        ' Any job can begin the transaction: here a read begins it, and the following insert joins
        ' it without the begin flag.
        pg.ReturnRecord("SELECT * FROM " & table, trans, True)
        Assert.NotNull(trans)
        pg.ExecuteQuery(pg.GenerateInsertQuery(Row("rolled back", 2), table), pg.Conn, trans)
        ' With its defaults TransCommit rolls back, so only "committed" is left, and the
        ' connection is closed again.
        pg.TransCommit(trans)
        Assert.Equal(ConnectionState.Closed, pg.Conn.State)
        Assert.Equal(Of Object)("committed", pg.ReturnData("SELECT string_agg(name, ',') FROM " & table, GetType(String)))
        ' The deferred unique constraint lets the duplicate 1 pass at statement time and fail only
        ' at commit, so the test expects TransCommit to let that error through instead of
        ' swallowing it.
        pg.ExecuteQuery("CREATE TEMP TABLE once (id int UNIQUE DEFERRABLE INITIALLY DEFERRED); INSERT INTO once VALUES (1), (1)", pg.Conn, trans, True)
        Assert.ThrowsAny(Of Exception)(Sub() pg.TransCommit(trans, True))
    End Sub

    <Fact>
    Public Sub ReturnDataTable_ReadsTheRowsWithTheSourceSchemaOrNothingOnError()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "table_item")
        Insert(pg, table, "a", 1)
        Insert(pg, table, "b", 2)
        Assert.Equal(2, pg.ReturnDataTable("SELECT * FROM " & table).Rows.Count)
        Dim da As New PgSqlDataAdapter
        ' Passing an adapter with True is expected to bring in the source schema as well, so the
        ' serial id becomes the primary key of the DataTable.
        Dim dt = pg.ReturnDataTable("SELECT * FROM " & table, da, True)
        Assert.Equal("id", dt.PrimaryKey.Single().ColumnName)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Null(pg.ReturnDataTable("SELECT * FROM nothere"))
    End Sub

    <Fact>
    Public Sub ReturnDataTable2_FillsANewOrTheGivenTableAndShowsErrors()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "table2_item")
        Insert(pg, table, "a", 1)
        Assert.Equal(Of Object)("a", pg.ReturnDataTable2("SELECT name FROM " & table).Rows(0)("name"))
        Dim given As New DataTable
        ' The fourth argument is the table to fill; the call is expected to put the rows into the
        ' caller's own DataTable.
        pg.ReturnDataTable2("SELECT name FROM " & table, , , given)
        Assert.Equal(Of Object)("a", given.Rows(0)("name"))

        Dim shown As New IO.StringWriter
        Dim stderr = Console.Error
        Console.SetError(shown)
        Try
            Assert.Null(pg.ReturnDataTable2("SELECT * FROM nothere"))
        Finally
            Console.SetError(stderr)
        End Try
        Assert.Contains("Connection DLL - Function ReturnDataTable()", shown.ToString())
    End Sub

    <Fact>
    Public Sub ExecuteScript_GetDT_RunsTheScriptThenSelectsAndThrowsItsError()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "script_item")
        ' Each generated insert ends with a semicolon, so two of them joined directly still form a
        ' valid script; "$~" separates the script from the SELECT whose rows are returned.
        Dim script = pg.GenerateInsertQuery(Row("a", 1), table) & pg.GenerateInsertQuery(Row("b", 2), table)
        Assert.Equal(2, pg.ExecuteScript_GetDT(script & "$~SELECT * FROM " & table).Rows.Count)

        Dim fresh As New clsPGConnection(ConnectionString)
        ' The failing script runs on a second, separate object, and the server's error is expected
        ' to reach the caller with the missing table's name in its message.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() fresh.ExecuteScript_GetDT("DELETE FROM nothere$~SELECT * FROM " & table))
        Assert.Contains("nothere", ex.Message)
    End Sub

    <Fact>
    Public Sub ExecuteMultipleQueries_RunsEveryStatementOrRollsAllBack()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "multiple_item")
        Dim script = pg.GenerateInsertQuery(Row("a", 1), table) & pg.GenerateInsertQuery(Row("b", 2), table)
        Dim trans As PgSqlTransaction = Nothing
        ' The first run inserts both rows. The second adds a failing statement and is expected to
        ' return False, and the count staying at 2 shows that its two inserts were rolled back
        ' too.
        Assert.True(pg.ExecuteMultipleQueries(script, pg.Conn, trans, True, True))
        Assert.Equal(2L, Count(pg, table))
        Assert.False(pg.ExecuteMultipleQueries(script & "DELETE FROM nothere;", pg.Conn, trans, True, True))
        Assert.Equal(2L, Count(pg, table))
    End Sub

    <Fact>
    Public Sub GenerateInsertQuery_BuildsAnInsertThatRuns()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim table = NewTable(pg, "insert_item")
        ' Row stores the Nothing in qty as DBNull before DefaultValue is set, so the 6 expected in
        ' the text must come from the column's DefaultValue. The name's double space is expected
        ' to collapse to one and its quote to be doubled.
        Dim dr = Row("it's  here", Nothing)
        dr.Table.Columns("qty").DefaultValue = 6
        Dim sQuery = pg.GenerateInsertQuery(dr, table, "id")
        ' The key column named in the third argument gets a Returning clause, and the statement
        ' ends with a semicolon.
        Assert.Equal("INSERT INTO insert_item(name,qty) VALUES ('it''s here',6) Returning id;", sQuery)
        Assert.Equal(1, CInt(pg.ReturnData(sQuery, GetType(Integer))))
        Assert.Equal(Of Object)("it's here", pg.ReturnRecord("SELECT name FROM " & table)("name"))
    End Sub

    <Fact>
    Public Sub GenerateInsertQuery_NumbersTheSeriesAndSetsTheMarkedColumns()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim dt As New DataTable
        For Each name In {"seriescode", "seriesno", "vchno", "createdby", "authorizedon", "amount", "billdate", "note"}
            dt.Columns.Add(name, If(name = "authorizedon" Or name = "billdate", GetType(Date), If(name = "amount", GetType(Integer), GetType(String))))
        Next
        ' The expected text shows each rule: null seriesno becomes to_number of a gen_series call
        ' that carries the 3 and the series code, and vchno (named as the fourth argument) becomes
        ' 'SV' joined to the same call. Null createdby takes the 7, authorizedon becomes now()
        ' whatever its value, amount 900000090 and the date 1/1/1900 become Null, and the null
        ' note is left out.
        Dim dr = dt.Rows.Add("SV", Nothing, Nothing, Nothing, Now, 900000090, #1/1/1900#, Nothing)
        Dim series = "gen_series(Null,'sale',3,'SV')"
        Assert.Equal("INSERT INTO sale(seriescode,seriesno,vchno,createdby,authorizedon,amount,billdate) VALUES ('SV',to_number(" & series & ",'99999999999'),'SV' || " & series & ",7,now(),Null,Null) Returning id;",
                     pg.GenerateInsertQuery(dr, "sale", "id", "vchno", 3, 7))
        ' With a branchid column its value 4 replaces Null as the first argument of gen_series.
        dt.Columns.Add("branchid", GetType(Integer))
        dr("branchid") = 4
        Assert.Contains("gen_series(4,'sale'", pg.GenerateInsertQuery(dr, "sale"))
    End Sub

    <Fact>
    Public Sub GenerateUpdateQuery_SetsTheFilledColumnsAndLogsTheEdit()
        Dim pg As New clsPGConnection(ConnectionString)
        pg.ExecuteQuery("DROP TABLE IF EXISTS update_item; CREATE TABLE update_item (id serial PRIMARY KEY, name text, qty integer, apply boolean, editlog text, isauthorized boolean)", pg.Conn)
        Dim dt = pg.ReturnDataTable("SELECT * FROM update_item")
        Dim dr = dt.Rows.Add(Nothing, "old", 1)
        ' The id column is null in the row, so the insert leaves it to the serial default and
        ' returns the new id through Returning.
        Dim id As Integer = pg.ReturnData(pg.GenerateInsertQuery(dr, "update_item", "id"), GetType(Integer))

        dr("id") = id
        dr("name") = "new"
        dr("qty") = DBNull.Value
        dr("apply") = True
        ' In the expected SET, qty is dropped because it holds DBNull, so the stored 1 survives,
        ' and apply is left out although it holds True. editlog gets an 'E-' mark with the user 5
        ' from the sixth argument, and the fourth argument is appended as it stands.
        Dim sQuery = pg.GenerateUpdateQuery(dr, "update_item", "id", ",isauthorized=true", , 5)
        Assert.Equal("UPDATE update_item SET name='new',editlog= COALESCE(editlog,'') || 'E-5-' || now() || chr(13),isauthorized=true WHERE id=" & id, sQuery)
        pg.ExecuteQuery(sQuery, pg.Conn)
        Dim rec = pg.ReturnRecord("SELECT * FROM update_item")
        Assert.Equal(Of Object)("new", rec("name"))
        Assert.Equal(Of Object)(1, rec("qty"))
        Assert.StartsWith("E-5-", CStr(rec("editlog")))

        ' Once the row's isauthorized is True, the editlog mark is expected to read 'EA-' instead
        ' of 'E-'.
        dr("isauthorized") = True
        Assert.Contains("'EA-5-'", pg.GenerateUpdateQuery(dr, "update_item", "id", , , 5))
    End Sub

    <Fact>
    Public Sub GenerateUpdateQueryWithSetNull_ClearsTheNullableColumnsButTheSeriesAndCreator()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim dt As New DataTable
        For Each name In {"id", "name", "seriescode", "seriesno", "createdby", "createdon", "code", "qty"}
            dt.Columns.Add(name)
        Next
        dt.Columns("code").AllowDBNull = False
        ' BeginLoadData suspends constraints, so the row can hold a null in code even though that
        ' column does not allow DBNull.
        dt.BeginLoadData()
        Dim dr = dt.Rows.Add("9", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 900000090)
        ' Null columns that allow DBNull are expected to be set to Null, and qty's 900000090 to
        ' Null as well. The series columns, createdby and createdon are left out, and so is code
        ' because it does not allow DBNull. The key column appears both in SET and in WHERE,
        ' quoted because the columns are strings.
        Assert.Equal("UPDATE item SET id='9',name=Null,qty=Null WHERE id='9'", pg.GenerateUpdateQueryWithSetNull(dr, "item", "id"))
    End Sub

    <Fact>
    Public Sub FormatDcValue_QuotesStringsAndDatesAndLeavesNumbers()
        Dim pg As New clsPGConnection(ConnectionString)
        ' With True the string is expected to be proper-cased, its spaces collapsed and its quote
        ' doubled; numbers and booleans are expected to come back unchanged and unquoted.
        Assert.Equal(Of Object)("'O''neil Street'", pg.FormatDcValue("o'neil   STREET", GetType(String), True))
        Assert.Equal(Of Object)(12.5D, pg.FormatDcValue(12.5D, GetType(Decimal)))
        Assert.Equal(Of Object)(True, pg.FormatDcValue(True, GetType(Boolean)))
        Dim d As Date = #1/5/2026 3:04:05 PM#
        ' A date column with the default DateTimeMode is expected to give the date alone, and one
        ' with Unspecified the date and a 12-hour time.
        Assert.Equal(Of Object)("'05-Jan-2026'", pg.FormatDcValue(d, GetType(Date), , New DataColumn("d", GetType(Date))))
        Assert.Equal(Of Object)("'05-Jan-2026 03:04:05 PM'", pg.FormatDcValue(d, GetType(Date), , New DataColumn("d", GetType(Date)) With {.DateTimeMode = DataSetDateTime.Unspecified}))
        Assert.Equal("05-Jan-2026", pg.FormatMyDate(d, False))
        Assert.Equal(Of Object)("a,b", pg.RRemove("a,b,", ","))
    End Sub

    <Fact>
    Public Sub CreatePrimaryKey_KeysOneAutoIncrementColumnOrSeveral()
        Dim pg As New clsPGConnection(ConnectionString)
        Dim dt As New DataTable
        Dim a = dt.Columns.Add("a", GetType(Integer))
        Dim b = dt.Columns.Add("b", GetType(Integer))
        ' With True and 10, the column is expected to become the only key and to auto-increment
        ' from 10, so a row added with Nothing there gets 10.
        pg.CreatePrimaryKey(a, dt, True, 10)
        Assert.Equal({a}, dt.PrimaryKey)
        Assert.Equal(Of Object)(10, dt.Rows.Add(Nothing, 1)("a"))
        ' Passing an array of columns replaces the key with a composite key over both columns.
        pg.CreatePrimaryKey({a, b}, dt)
        Assert.Equal({a, b}, dt.PrimaryKey)
    End Sub

End Class
