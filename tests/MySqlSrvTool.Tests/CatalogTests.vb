''' <summary>
''' The jobs that read the server's catalog and change columns, on the SQL Server stand-in, with
''' the index, table and column DDL run there too.
''' </summary>
Public Class CatalogTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' xUnit builds one StandIn for the whole class and shares it across these tests, so each test
    ''' works in a database of its own name (Info, Objects, Cols, ...) to keep their tables apart.
    ''' </summary>
    Private ReadOnly si As StandIn

    Public Sub New(parStandIn As StandIn)
        si = parStandIn
    End Sub

    ''' <summary>Makes table Shop from a column list through CreateTableSQL, with two rows.</summary>
    Private Sub MakeShop(parDB As String)
        ' Each array gives name, type, length, then the nullable, identity and primary-key flags,
        ' as ColumnMetadata_ReportsKeyIdentityTypesAndLengths reads them back: Id is the identity,
        ' Code the key, and Name and Price nullable.
        Dim dt As DataTable = DDLTextTests.ColTable({"Id", "int", 4, 0, 1, 0}, {"Code", "varchar", 10, 0, 0, 1}, {"Name", "nvarchar", 40, 1, 0, 0}, {"Price", "decimal", 9, 1, 0, 0})
        ' Neither insert gives Id, so the identity numbers the rows 1 and 2. Price stays NULL in
        ' both rows, and the second row's Name is NULL too.
        si.Use(parDB, MSSQLDDL.CreateTableSQL(dt, "Shop"), "INSERT INTO Shop (Code, Name) VALUES ('A1', N'Apples')", "INSERT INTO Shop (Code) VALUES ('B2')")
    End Sub

    <Theory>
    <InlineData("8.00.2039", MSSQLFun.MSSqlVersion.SQL2000)>
    <InlineData("9.00.5000.00", MSSQLFun.MSSqlVersion.SQL2005)>
    <InlineData("10.0.1600.22", MSSQLFun.MSSqlVersion.SQL2008)>
    <InlineData("10.50.1600.1", MSSQLFun.MSSqlVersion.SQL2008R2)>
    <InlineData("", MSSQLFun.MSSqlVersion.UnKnown)>
    Public Sub MSSQLVersion_ByProductVersion(parVersion As String, parExpected As MSSQLFun.MSSqlVersion)
        Using other As New StandIn(parVersion)
            Using cn = other.Open("Ver")
                Assert.Equal(parExpected, MSSQLFun.GetMSSQLVersion(cn))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ServerInforDT_FourPropertiesUpToFlagTwoAllAbove()
        si.Use("Info")
        ' No connection is passed. Flag 2 must give exactly the four properties below, and flag 3
        ' gives 31 columns, among them MachineName, which must equal this machine's name.
        Dim dt As DataTable = MSSQLFun.GetSQLServerInforDT(Nothing, 2)
        Assert.Equal({"ProductVersion", "ProductLevel", "Edition", "InstanceName"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' 10.50.1600.1 is the version the shared fixture reports, so the other tests on it get the
        ' 2008 R2 forms of the catalog queries.
        Assert.Equal("10.50.1600.1", dt.Rows(0)("ProductVersion").ToString())
        dt = MSSQLFun.GetSQLServerInforDT(Nothing, 3)
        Assert.Equal(31, dt.Columns.Count)
        Assert.Equal(Environment.MachineName, dt.Rows(0)("MachineName").ToString())
    End Sub

    <Fact>
    Public Sub AllDBDT_ListsEachDatabase()
        ' Opening and closing Sales at once is enough to make it exist. Subset checks only that
        ' both databases appear in the list, since other tests on the shared fixture add their own
        ' databases.
        si.Open("Sales").Dispose()
        Using cn = si.Open("Stock")
            Assert.Subset(New HashSet(Of String)(StandIn.Col(MSSQLFun.GetAllDBDT(cn), "DATABASE_NAME")), New HashSet(Of String)({"Sales", "Stock"}))
        End Using
    End Sub

    <Fact>
    Public Sub TablesAndObjects_ListOnlyTheirType()
        MakeShop("Objects")
        si.Use("Objects", "CREATE TABLE Area (Name varchar(20))", "CREATE VIEW vShop AS SELECT Code FROM Shop")
        Using cn = si.Open("Objects")
            ' The table list must leave out the view vShop and return Area and Shop in name order.
            ' PK_Shop is the key constraint that CreateTableSQL named after the table.
            Assert.Equal({"Area", "Shop"}, StandIn.Col(MSSQLFun.GetAllTablesDT(cn), "name"))
            Assert.Equal({"vShop"}, StandIn.Col(MSSQLFun.GetAllSQLObject(cn, SQLXType.View), "name"))
            Assert.Equal({"PK_Shop"}, StandIn.Col(MSSQLFun.GetAllSQLObject(cn, SQLXType.Primary_Key_Constraint), "name"))
        End Using
    End Sub

    <Fact>
    Public Sub ColumnMetadata_ReportsKeyIdentityTypesAndLengths()
        MakeShop("Cols")
        Dim dt As DataTable = MSSQLFun.GetAllTableColsDT("Shop")
        Assert.Equal({"Id", "Code", "Name", "Price"}, StandIn.Col(dt, "ColName"))
        Assert.Equal({"int", "varchar", "nvarchar", "decimal"}, StandIn.Col(dt, "DataType"))
        Assert.Equal({"4", "10", "40", "9"}, StandIn.Col(dt, "DataLength"))
        Assert.Equal({"0", "1", "0", "0"}, StandIn.Col(dt, "PKFlag"))
        Assert.Equal({"1", "0", "0", "0"}, StandIn.Col(dt, "IsIdentityFlag"))
        Assert.Equal({"0", "0", "1", "1"}, StandIn.Col(dt, "IsNullFlag"))
        Assert.Equal({"V", "", "", ""}, StandIn.Col(dt, "RptIsIdentityFlag"))
        ' The quote in O'Brien must come out doubled inside the string literal of the generated
        ' SQL.
        Assert.Contains("AND i_s.TABLE_NAME ='O''Brien' ", MSSQLFun.GetTableSql("O'Brien"))
        ' The 2008 R2 form reads descriptions from sys.extended_properties.
        dt = DBSQLTool.GetDBTable(MSSQLFun.GetTableSql("Shop"))
        Assert.Equal({"Id", "Code", "Name", "Price"}, StandIn.Col(dt, "ColName"))
        Assert.Equal({"0", "1", "0", "0"}, StandIn.Col(dt, "PKFlag"))
        ' This form reports a length only for the character columns, leaving int and decimal
        ' empty, unlike GetAllTableColsDT, which gives 4 and 9.
        Assert.Equal({"", "10", "40", ""}, StandIn.Col(dt, "DataLength"))
        ' The identity column numbered the rows.
        Assert.Equal({"1", "2"}, StandIn.Col(DBSQLTool.GetDBTable("SELECT Id FROM Shop ORDER BY Code"), "Id"))
    End Sub

    <Fact>
    Public Sub CreateTableSQL_CopiesATableFromItsColumnRows()
        MakeShop("Copy")
        ' The column rows that GetAllTableColsDT returns have the same shape CreateTableSQL takes
        ' from ColTable, so Shop2 must come back with each of the compared properties equal to
        ' Shop's.
        DBSQLTool.GetDBExec(MSSQLDDL.CreateTableSQL(MSSQLFun.GetAllTableColsDT("Shop"), "Shop2"))
        Dim a As DataTable = MSSQLFun.GetAllTableColsDT("Shop"), b As DataTable = MSSQLFun.GetAllTableColsDT("Shop2")
        For Each strCol As String In {"ColName", "DataType", "DataLength", "PKFlag", "IsIdentityFlag", "IsNullFlag"}
            Assert.Equal(StandIn.Col(a, strCol), StandIn.Col(b, strCol))
        Next
    End Sub

    <Fact>
    Public Sub ColFrmSQL_PicksTheFormByVersionAndReadsOtherDatabases()
        MakeShop("Home")
        si.Use("Away", "CREATE TABLE Remote (Code char(3) NOT NULL, Qty int)")
        ' The last Use was on Away, so Shop in Home is reached here only through the database
        ' argument.
        Assert.Equal({"0", "1", "0", "0"}, StandIn.Col(MSSQLFun.GetAllTableColsDT("Shop", "Home"), "PKFlag"))
        si.Use("Home")
        Assert.Contains("sys.extended_properties", MSSQLFun.GetAllColFrmSQL("Shop"))
        Assert.Equal({"Code", "Qty"}, StandIn.Col(MSSQLFun.GetAllTableColsDT("Remote", "Away"), "ColName"))
        Assert.Equal({"3", "4"}, StandIn.Col(MSSQLFun.GetAllTableColsDT("Remote", "Away"), "DataLength"))
        ' Against a SQL 2000 version the generated queries must switch from
        ' sys.extended_properties to sysproperties while still returning the columns.
        Using old As New StandIn("8.00.2039")
            old.Use("Old", "CREATE TABLE T (Code char(3))")
            Assert.Contains("sysproperties", MSSQLFun.GetAllColFrmSQL("T"))
            Assert.Contains("sysproperties s On s.id", MSSQLFun.GetTableSql("T"))
            Assert.Equal({"Code"}, StandIn.Col(MSSQLFun.GetAllTableColsDT("T"), "ColName"))
        End Using
    End Sub

    <Fact>
    Public Sub ObjectContent_GivesTextsAndParents()
        si.Use("Texts", "CREATE TABLE Area (Name varchar(20), Qty int DEFAULT 0)", "CREATE VIEW vArea AS SELECT Name FROM Area")
        Dim dt As DataTable = MSSQLFun.GetObjectContentDT(SQLXType.View)
        Assert.Equal({"vArea"}, StandIn.Col(dt, "name"))
        Assert.Equal("CREATE VIEW vArea AS SELECT Name FROM Area", dt.Rows(0)("text").ToString())
        ' Qty's DEFAULT 0 makes a default constraint whose parent is Area, so filtering by Area
        ' finds it and filtering by Other finds nothing.
        dt = DBSQLTool.GetDBTable(MSSQLFun.GetObjectContentSQL(SQLXType.Default_Or_Default_Constraint, "Area"))
        Assert.Equal({"Area"}, StandIn.Col(dt, "ParentObjName"))
        Assert.Empty(DBSQLTool.GetDBTable(MSSQLFun.GetObjectContentSQL(SQLXType.Default_Or_Default_Constraint, "Other")).Rows)
    End Sub

    <Fact>
    Public Sub Columns_AddAlterDropOnThePassedConnection()
        si.Use("Default")
        si.Use("Passed", "CREATE TABLE Area (Name varchar(20))", "CREATE VIEW vArea AS SELECT Name FROM Area")
        si.Use("Default")
        Using cn = si.Open("Passed")
            MSSQLFun.AddTableColumn("Area", "Note", MSSQLDataType.TypeVarchar, 20, cn)
            ' A length on int is refused with error 1001 and sent again without it.
            MSSQLFun.AddTableColumn("Area", "Qty", MSSQLDataType.TypeInt, 4, cn)
            ' Note changes from varchar(20) to nvarchar(40), which the type and length checks
            ' below confirm.
            MSSQLFun.AlterTableColumn("Area", "Note", MSSQLDataType.TypeNVarChar, 40, cn)
            Dim dt As DataTable = MSSQLFun.GetAllTableColsDT("Area", parSqlCn:=cn)
            Assert.Equal({"Name", "Note", "Qty"}, StandIn.Col(dt, "ColName"))
            Assert.Equal({"varchar", "nvarchar", "int"}, StandIn.Col(dt, "DataType"))
            Assert.Equal({"20", "40", "4"}, StandIn.Col(dt, "DataLength"))
            MSSQLFun.DropTableColumn("Area", "Note", cn)
            Assert.Equal({"Name", "Qty"}, StandIn.Col(MSSQLFun.GetAllTableColsDT("Area", parSqlCn:=cn), "ColName"))
            ' A view that reads the table keeps working.
            Assert.Empty(DBSQLTool.GetDBTable("SELECT Name FROM vArea", Nothing, cn).Rows)
        End Using
        ' Outside the Using, calls without a connection go to the Default database, which has no
        ' user tables; this shows the column changes went only to the passed connection's
        ' database.
        Assert.Empty(DBSQLTool.GetDBTable("SELECT name FROM sysobjects WHERE type = 'U'").Rows)
    End Sub

    <Fact>
    Public Sub ColumnAndIndexDDL_RunOnTheServer()
        si.Use("Ddl", "CREATE TABLE Area (Name varchar(20))")
        Dim dr As DataRow = DDLTextTests.ColTable({"Note", "nvarchar", 30, 1, 0, 0}).Rows(0)
        DBSQLTool.GetDBExec(MSSQLDDL.AlterColSqlTxt(dr, "Area"))
        DBSQLTool.GetDBExec(MSSQLIndex.GetCreateIndexSql("Area", "Note", True, True))
        Assert.Equal({"idx_Area_Note"}, StandIn.Col(DBSQLTool.GetDBTable("SELECT name FROM sysindexes WHERE id = OBJECT_ID('Area')"), "name"))
        ' Both inserts sit in one batch and repeat 'x' in Note, so the second must be refused with
        ' error 2627, which shows the new index enforces uniqueness.
        Dim ex = Assert.Throws(Of SqlClient.SqlException)(Sub() DBSQLTool.GetDBExec("INSERT INTO Area (Note) VALUES ('x') INSERT INTO Area (Note) VALUES ('x')"))
        Assert.Equal(2627, ex.Number)
        DBSQLTool.GetDBExec(MSSQLIndex.GetDropIndexSql("Area", "idx_Area_Note"))
        DBSQLTool.GetDBExec(MSSQLDDL.AlterColSqlTxt(dr, "Area", MSSQLDDL.AlterColType.Drop))
        Assert.Equal({"Name"}, StandIn.Col(MSSQLFun.GetAllTableColsDT("Area"), "ColName"))
        ' Area has no key, so once idx_Area_Note is dropped the unfiltered query on sysindexes
        ' must return no rows.
        Assert.Empty(DBSQLTool.GetDBTable("SELECT name FROM sysindexes").Rows)
    End Sub

End Class
