' Uses the library against a server: by default the SQL Server stand-in on 127.0.0.1,14330
' (dotnet run --project stubs/SqlServerStandIn -- --port 14330), database Demo.

Module Program

    ''' <summary>
    ''' A first argument, if given, is used as the whole connection string; any further arguments
    ''' are ignored.
    ''' </summary>
    Sub Main(args As String())
        DBSQLTool.ConnectionString = If(args.Length > 0, args(0), "Server=127.0.0.1,14330;Initial Catalog=Demo;User ID=sa;Password=x;Encrypt=False")

        ' A table from a column list, as CreateTableSQL takes it, made again on each run.
        Dim cols As New DataTable
        ' The columns are added without a type, so they hold text: a DataLength of 4 is stored as
        ' "4" and each flag as "0" or "1".
        For Each name As String In {"ColName", "DataType", "DataLength", "IsNullFlag", "IsIdentityFlag", "PKFlag"}
            cols.Columns.Add(name)
        Next
        cols.Rows.Add("Id", "int", 4, 0, 1, 0)
        cols.Rows.Add("Code", "varchar", 10, 0, 0, 1)
        cols.Rows.Add("Name", "nvarchar", 40, 1, 0, 0)
        cols.Rows.Add("Qty", "int", 4, 1, 0, 0)
        ' Shop is dropped only when the table list names it, so the first run on an empty database
        ' does not fail on DROP TABLE.
        If MSSQLFun.GetAllTablesDT(Nothing).Select("name = 'Shop'").Length > 0 Then DBSQLTool.GetDBExec("DROP TABLE Shop")
        DBSQLTool.GetDBExec(MSSQLDDL.CreateTableSQL(cols, "Shop"))

        ' Id is not given in the INSERT, so each row relies on the identity flag set for Id above.
        For Each item In {("A1", "Apples", 12), ("B2", "Bread", 3), ("C3", "Cheese", 7)}
            Dim params As New DBBaseTool.ParameterCollection From {
                New SqlClient.SqlParameter("@Code", item.Item1), New SqlClient.SqlParameter("@Name", item.Item2), New SqlClient.SqlParameter("@Qty", item.Item3)}
            DBSQLTool.GetDBExec("INSERT INTO Shop (Code, Name, Qty) VALUES (@Code, @Name, @Qty)", params)
        Next

        Dim info As DataRow = MSSQLFun.GetSQLServerInforDT().Rows(0)
        Console.WriteLine("Server version: " & info("ProductVersion").ToString() & " (" & MSSQLFun.GetMSSQLVersion().ToString() & ")")
        Console.WriteLine("User tables: " & String.Join(", ", MSSQLFun.GetAllTablesDT(Nothing).Rows.Cast(Of DataRow)().Select(Function(r) r("name").ToString())))
        Console.WriteLine("Columns of Shop:")
        For Each r As DataRow In MSSQLFun.GetAllTableColsDT("Shop").Rows
            Console.WriteLine(String.Format("  {0,-5} {1,-9} length {2,-3} key {3} identity {4} nullable {5}", r("ColName"), r("DataType"), r("DataLength"), r("PKFlag"), r("IsIdentityFlag"), r("IsNullFlag")))
        Next
        ' The table is made again on each run, so this counts only the three rows inserted above.
        Console.WriteLine("Rows in Shop: " & DBSQLTool.GetDBTable("SELECT Id, Code, Name, Qty FROM Shop ORDER BY Id").Rows.Count)
    End Sub

End Module
