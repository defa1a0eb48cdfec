''' <summary>
''' The MyDBTools calls every server job runs through, on the SQL Server stand-in.
''' </summary>
Public Class DBToolsTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' Filled by xUnit from the class fixture, so every test in the class shares one StandIn
    ''' server; each test picks its own database name to keep its tables apart from the other tests.
    ''' </summary>
    Private ReadOnly si As StandIn

    Public Sub New(parStandIn As StandIn)
        si = parStandIn
    End Sub

    <Fact>
    Public Sub DBSQLTool_ParametersDefaultAndPassedConnections()
        ' Use also points DBSQLTool's default connection at Tools, so every call below that is
        ' given no connection runs there.
        si.Use("Tools", "CREATE TABLE T (Name nvarchar(10), Qty int)")
        Dim params As New DBBaseTool.ParameterCollection From {New SqlParameter("@Name", "a'b"), New SqlParameter("@Qty", 5)}
        Assert.Equal(1, DBSQLTool.GetDBExec("INSERT INTO T (Name, Qty) VALUES (@Name, @Qty)", params))
        ' The same parameter collection is reused, so this adds a second a'b row with Qty 5 + 5 =
        ' 10; the quote in a'b travels as a value and never splits the SQL text.
        Assert.Equal(1, DBSQLTool.GetDBExec("INSERT INTO T (Name, Qty) VALUES (@Name, @Qty + 5)", params))
        Assert.Equal("a'b", DBSQLTool.GetDBVal("SELECT Name FROM T WHERE Qty = 5"))
        ' No matching row gives an empty string rather than Nothing.
        Assert.Equal("", DBSQLTool.GetDBVal("SELECT Name FROM T WHERE Qty = 7"))
        Using cn As New SqlConnection(si.ConnStr("Tools"))
            Assert.Equal(2, DBSQLTool.GetDBTable("SELECT Name FROM T", Nothing, cn).Rows.Count)
            ' A connection passed in closed is left closed after GetDBTable.
            Assert.Equal(ConnectionState.Closed, cn.State)
            cn.Open()
            DBSQLTool.GetDBExec("DELETE FROM T WHERE Qty = 10", Nothing, cn)
            ' A connection passed in open stays open after GetDBExec, so the caller keeps it.
            Assert.Equal(ConnectionState.Open, cn.State)
        End Using
        ' Deleting Qty 10 leaves only the first insert.
        Assert.Equal({"5"}, StandIn.Col(DBSQLTool.GetDBTable("SELECT Qty FROM T"), "Qty"))
    End Sub

    <Fact>
    Public Sub DBCreateTempDT_NamesAreUniqueAndTheTableHoldsTheRows()
        si.Use("Temp", "CREATE TABLE T (C int)", "INSERT INTO T VALUES (1)", "INSERT INTO T VALUES (2)")
        ' Two names made from the same prefix in quick succession still differ.
        Assert.NotEqual(DBCreateTempDT.GetTempTableNameByDateTime("X"), DBCreateTempDT.GetTempTableNameByDateTime("X"))
        Dim strName As String = DBCreateTempDT.GetSqlTempDTName("SELECT C FROM T WHERE C > 1")
        Assert.Equal({"2"}, StandIn.Col(DBSQLTool.GetDBTable("SELECT C FROM " & strName), "C"))
        DBCreateTempDT.DropSqlTempTable(strName)
        ' After the drop, only T is listed, so no temp table is left behind.
        Assert.Equal({"T"}, StandIn.Col(MSSQLFun.GetAllTablesDT(Nothing), "name"))
    End Sub

End Class
