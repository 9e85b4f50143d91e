' The library's example: creates a table, inserts two rows built with GenerateInsertQuery, reads them back and prints them.
' The connection string is the first argument, or else the environment variable WELVIVEL_PG.
Module Program

    Sub Main(ByVal args() As String)
        Dim connectionString As String = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("WELVIVEL_PG"))
        Dim pg As New WelviVel.clsPGConnection(connectionString)

        pg.ExecuteQuery("DROP TABLE IF EXISTS example_item; CREATE TABLE example_item (id serial PRIMARY KEY, name text, price numeric, createdby integer)", pg.Conn)
        Dim items As DataTable = pg.ReturnDataTable("SELECT name, price, createdby FROM example_item LIMIT 0")
        items.Rows.Add("blue  pen", 2.5D)
        items.Rows.Add("red pencil", 1.25D)
        For Each row As DataRow In items.Rows
            Dim sQuery As String = pg.GenerateInsertQuery(row, "example_item", , , , 7)
            Console.WriteLine(sQuery)
            pg.ExecuteQuery(sQuery, pg.Conn)
        Next

        For Each row As DataRow In pg.ReturnDataTable("SELECT id, name, price, createdby FROM example_item ORDER BY id").Rows
            Console.WriteLine(String.Join(" | ", row.ItemArray))
        Next
    End Sub

End Module
