''' <summary>
''' The schema function, log clearing, index rebuilds and linked servers on the SQL Server
''' stand-in.
''' </summary>
Public Class MaintenanceTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly si As StandIn

    Public Sub New(parStandIn As StandIn)
        si = parStandIn
    End Sub

    <Fact>
    Public Sub LinkedServer_AddTwiceKeepsOneDropRemovesItAndItsLogin()
        ' Open hands back a connection that is already open on Links, and the linked-server calls
        ' run on it.
        Using cn = si.Open("Links")
            MSSQLSysSP.AddLinkedServer("O'Hare", "o'user", "p'w", cn)
            ' Quotes in the name, login and password are passed through intact, and adding the
            ' same server twice leaves only one entry.
            MSSQLSysSP.AddLinkedServer("O'Hare", "o'user", "p'w", cn)
            Dim strServers As String = "SELECT name FROM sys.servers WHERE server_id <> 0"
            Assert.Equal({"O'Hare"}, StandIn.Col(DBSQLTool.GetDBTable(strServers, Nothing, cn), "name"))
            ' The server records the login mapped to each linked server, so this checks the login
            ' was set along with the server.
            Assert.Equal("o'user", si.Server.LinkedServers("O'Hare"))
            MSSQLSysSP.DropLinkedServer("O'Hare", parSqlCn:=cn)
            Assert.Empty(DBSQLTool.GetDBTable(strServers, Nothing, cn).Rows)
            Assert.False(si.Server.LinkedServers.ContainsKey("O'Hare"))
            ' Dropping a server that is gone raises no error.
            MSSQLSysSP.DropLinkedServer("O'Hare", parSqlCn:=cn)
        End Using
    End Sub

    <Fact>
    Public Sub FnTableSchemaDT_TextByVersionAndASecondCallFails()
        Using cn = si.Open("Fn")
            MSSQLFun.CreateSQLFnTableSchemaDT(cn)
            ' Objects of type IF are listed from the connection's database, so the new function
            ' shows up there.
            Dim dt As DataTable = MSSQLFun.GetObjectContentDT("IF", cn)
            Assert.Equal({"fn_GetTableSchemaDT"}, StandIn.Col(dt, "name"))
            ' An inline function is not an assembly one.
            Assert.Empty(MSSQLFun.GetAllSQLObject(cn, SQLXType.Assembly_Table_Valued_Function).Rows)
            Assert.Contains("sys.extended_properties", dt.Rows(0)("text").ToString())
            ' A second create on the same database fails because the function already exists.
            Dim ex = Assert.Throws(Of SqlClient.SqlException)(Sub() MSSQLFun.CreateSQLFnTableSchemaDT(cn))
            Assert.Equal(2714, ex.Number)
        End Using
        ' On the 8.00 server the function text reads sysproperties instead of
        ' sys.extended_properties.
        Using old As New StandIn("8.00.2039")
            Using cn = old.Open("Fn")
                MSSQLFun.CreateSQLFnTableSchemaDT(cn)
                Assert.Contains("sysproperties", MSSQLFun.GetObjectContentDT("IF", cn).Rows(0)("text").ToString())
            End Using
        End Using
    End Sub

    <Theory>
    <InlineData("8.00.2039", Nothing)>
    <InlineData("9.00.5000.00", Nothing)>
    <InlineData("10.0.1600.22", "FULL")>
    <InlineData("10.50.1600.1", "FULL")>
    Public Sub ClearDBLog_RunsTheFormOfEachVersion(parVersion As String, parRecovery As String)
        Using other As New StandIn(parVersion)
            other.Use("Logs", "CREATE TABLE T (C int)", "INSERT INTO T VALUES (1)")
            ' The default connection is moved to Main, so ClearDBLog must act on the database it
            ' is named, not the default one.
            other.Use("Main")
            MSSQLFun.ClearDBLog("Logs")
            Assert.Equal(parRecovery, other.Server.RecoveryModels.GetValueOrDefault("Logs"))
            ' The pooled connection that ran USE Logs is back on its own database when used again.
            Assert.Empty(MSSQLFun.GetAllTablesDT(Nothing).Rows)
            ' An unknown database name surfaces as a SqlException carrying the server's error
            ' number.
            Assert.Equal(911, Assert.Throws(Of SqlClient.SqlException)(Sub() MSSQLFun.ClearDBLog("NoSuchDB")).Number)
        End Using
    End Sub

    <Theory>
    <InlineData(30, "REBUILD")>
    <InlineData(12, "REORGANIZE")>
    Public Sub ReBuildIndexFragmentation_LeavesNoneFragmented(parFragmentation As Double, parAction As String)
        Using other As New StandIn("10.50.1600.1", parFragmentation)
            ' One index is named by GetCreateIndexSql (idx_T_C) and one by hand, so both naming
            ' forms are checked.
            other.Use("Frag", "CREATE TABLE T (C int, D int)", MSSQLIndex.GetCreateIndexSql("T", "C"), "CREATE INDEX ix_D ON T (D)")
            Dim dt As DataTable = DBSQLTool.GetDBTable(MSSQLDML.GetIndexFragmentationSql())
            ' The rows are sorted first, since their order from the server is not part of the
            ' check.
            Assert.Equal({"ALTER INDEX [idx_T_C] ON [dbo].[T] " & parAction, "ALTER INDEX [ix_D] ON [dbo].[T] " & parAction}, StandIn.Col(dt, dt.Columns(0).ColumnName).OrderBy(Function(s) s))
            MSSQLFun.ReBuildIndexFragmentation()
            ' After the rebuild, the fragmentation query finds nothing left to do.
            Assert.Empty(DBSQLTool.GetDBTable(MSSQLDML.GetIndexFragmentationSql()).Rows)
        End Using
    End Sub

    <Fact>
    Public Sub ReBuildIndexFragmentation_NoneFragmentedNothingToDo()
        si.Use("NoFrag", "CREATE TABLE T (C int)", "CREATE INDEX ix_C ON T (C)")
        Assert.Empty(DBSQLTool.GetDBTable(MSSQLDML.GetIndexFragmentationSql()).Rows)
        MSSQLFun.ReBuildIndexFragmentation()
        ' With nothing fragmented, the rebuild leaves the index in place.
        Assert.Equal({"ix_C"}, StandIn.Col(DBSQLTool.GetDBTable("SELECT name FROM sys.indexes"), "name"))
    End Sub

End Class
