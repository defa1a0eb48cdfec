''' <summary>
''' The jobs that only write T-SQL text: index, table, column, database and restore DDL.
''' </summary>
Public Class DDLTextTests

    ''' <summary>
    ''' Builds the column-description table that the DDL methods read, one row per column; the
    ''' columns are added with no type, so they hold text, and a Nothing cell becomes DBNull.
    ''' </summary>
    Friend Shared Function ColTable(ParamArray parRows()() As Object) As DataTable
        Dim dt As New DataTable
        For Each strCol As String In {"ColName", "DataType", "DataLength", "IsNullFlag", "IsIdentityFlag", "PKFlag"}
            dt.Columns.Add(strCol)
        Next
        For Each row In parRows
            ' Each object array fills the six columns by position.
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub IndexDDL_PutsUniqueBeforeClusteredAndNamesTheIndex()
        ' With both flags set, UNIQUE comes before CLUSTERED and the given name is used as it
        ' stands.
        Assert.Equal(" Create  UNIQUE  CLUSTERED  Index ix_Name On Orders(CustId)", MSSQLIndex.GetCreateIndexSql("Orders", "CustId", True, True, "ix_Name"))
        Assert.Equal(" Drop Index Orders.ix_Name", MSSQLIndex.GetDropIndexSql("Orders", "ix_Name"))
    End Sub

    <Fact>
    Public Sub IndexDDL_EmptyOrNoNameGivesGeneratedName()
        ' An empty name, like an omitted one, gives idx_<table>_<column>, here idx_Orders_CustId.
        Assert.Equal(" Create  Index idx_Orders_CustId On Orders(CustId)", MSSQLIndex.GetCreateIndexSql("Orders", "CustId", parIndexName:=""))
        Assert.Equal(" Create  CLUSTERED  Index idx_Orders_CustId On Orders(CustId)", MSSQLIndex.GetCreateIndexSql("Orders", "CustId", False, True))
    End Sub

    <Fact>
    Public Sub CreateTableSQL_WritesColumnsThenKeyInRowOrder()
        ' Name and Code carry PKFlag 1, Name has DBNull as its identity flag, Id is the identity
        ' column, and Price's length "18,2" is text that is copied unchanged into (18,2).
        Dim dt As DataTable = ColTable({"Name", "varchar", 50, 0, Nothing, 1}, {"Id", "int", 4, 0, 1, 0}, {"Code", "char", 3, 1, 0, 1}, {"Price", "decimal", "18,2", 1, 0, 0})
        Dim strSql As String = MSSQLDDL.CreateTableSQL(dt, "Shop")
        ' IsNullFlag 0 writes Not Null and 1 writes Null; char types get a length and the COLLATE
        ' clause, while the identity int gets neither.
        Assert.StartsWith(" Create Table [dbo].[Shop] (" & vbCrLf & "[Name] [varchar] (50) COLLATE Chinese_Taiwan_Stroke_CI_AS  Not  Null , [Id] [int] IDENTITY(1,1) Not  Null , [Code] [char] (3) COLLATE Chinese_Taiwan_Stroke_CI_AS   Null , [Price] [decimal] (18,2)   Null ", strSql)
        Assert.Contains(" ALTER TABLE [dbo].[Shop] WITH NOCHECK ADD ", strSql)
        ' The key columns go into the PK_<table> constraint in row order, Name before Code, and Id
        ' with PKFlag 0 is left out.
        Assert.Contains("CONSTRAINT [PK_Shop] PRIMARY KEY  CLUSTERED " & vbCrLf & " (" & vbCrLf & "[Name]" & vbCrLf & ", [Code]" & vbCrLf, strSql)
        Assert.EndsWith("    ;" & vbCrLf, strSql)
    End Sub

    <Fact>
    Public Sub CreateTableSQL_NoKeyRowGivesNoConstraint()
        ' The third argument "GO" is written after the closing ON [PRIMARY], followed by a blank
        ' line.
        Dim strSql As String = MSSQLDDL.CreateTableSQL(ColTable({"Id", "int", 4, 1, 0, 0}), "Log", "GO")
        Assert.DoesNotContain("ALTER TABLE", strSql)
        Assert.EndsWith(" ) ON [PRIMARY] " & vbCrLf & "        GO" & vbCrLf & vbCrLf, strSql)
    End Sub

    <Fact>
    Public Sub AlterColSqlTxt_AddAlterDropOnTheGivenTable()
        Dim dr As DataRow = ColTable({"Note", "nvarchar", 20, 1, 0, 0}).Rows(0)
        Assert.Equal(" ALTER TABLE Area Add [Note] [nvarchar] (20) COLLATE Chinese_Taiwan_Stroke_CI_AS   Null ;", MSSQLDDL.AlterColSqlTxt(dr, "Area"))
        Assert.Equal(" ALTER TABLE Area Alter Column [Note] [nvarchar] (20) COLLATE Chinese_Taiwan_Stroke_CI_AS   Null ;", MSSQLDDL.AlterColSqlTxt(dr, "Area", MSSQLDDL.AlterColType.Alter))
        ' The drop form writes only the column name and has no closing semicolon.
        Assert.Equal(" ALTER TABLE Area Drop Column Note", MSSQLDDL.AlterColSqlTxt(dr, "Area", MSSQLDDL.AlterColType.Drop, ""))
    End Sub

    <Theory>
    <InlineData("Decimal", 1, "[C] [Decimal] IDENTITY(1,1) Not  Null ")>
    <InlineData("ntext", 0, "[C] [ntext] COLLATE Chinese_Taiwan_Stroke_CI_AS  Not  Null ")>
    <InlineData("VarChar", 0, "[C] [VarChar] (8) COLLATE Chinese_Taiwan_Stroke_CI_AS  Not  Null ")>
    <InlineData("varbinary", 0, "[C] [varbinary] (8)  Not  Null ")>
    <InlineData("bigint", 1, "[C] [bigint] IDENTITY(1,1) Not  Null ")>
    <InlineData("datetime", 0, "[C] [datetime]  Not  Null ")>
    Public Sub ColumnDDL_EachTypeBranch(parType As String, parIdentity As Integer, parExpected As String)
        ' Every row has length 8, so whether "(8)" appears shows which branch a type takes:
        ' VarChar gets it despite its case, Decimal with identity and ntext do not, and only the
        ' text types get COLLATE.
        Dim dr As DataRow = ColTable({"C", parType, 8, 0, parIdentity, 0}).Rows(0)
        Assert.Equal(" ALTER TABLE T Add " & parExpected & ";", MSSQLDDL.AlterColSqlTxt(dr, "T"))
    End Sub

    <Fact>
    Public Sub CreateDBSql_PathWithOrWithoutClosingBackslash()
        Dim strSql As String = MSSQLDDL.GetCreateDBSql("Sales", "D:\DB")
        ' A closing backslash on the folder makes no difference to the text.
        Assert.Equal(strSql, MSSQLDDL.GetCreateDBSql("Sales", "D:\DB\"))
        Assert.StartsWith(" Create DataBase Sales" & vbCrLf & " ON ", strSql)
        ' Data and log files are named <database>_Data.mdf and <database>_Log.ldf inside the
        ' folder.
        Assert.Contains("FILENAME = 'D:\DB\Sales_Data.mdf'", strSql)
        Assert.Contains("FILENAME ='D:\DB\Sales_Log.ldf'", strSql)
        Assert.EndsWith(";", strSql)
    End Sub

    <Fact>
    Public Sub RestoreDBSql_MovesEachLogicalFile()
        Dim strSql As String = MSSQLDDL.GetRestoreDBSql("Sales", "E:\bk\Sales.bak", "D:\DB", "Sales_Data", "Sales_Log")
        ' The text opens with a semicolon and uses WITH Replace, so an existing database of that
        ' name is overwritten.
        Assert.StartsWith("; Restore DataBase Sales From Disk='E:\bk\Sales.bak'" & vbCrLf & "  WITH Replace ", strSql)
        ' Each logical file name is moved to <folder>\<logical name> with .mdf for the data file
        ' and .ldf for the log.
        Assert.Contains("Move 'Sales_Data' TO 'D:\DB\Sales_Data.mdf'", strSql)
        Assert.Contains("Move 'Sales_Log' TO 'D:\DB\Sales_Log.ldf'", strSql)
    End Sub

End Class
