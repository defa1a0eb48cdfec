''' <summary>
''' Columns to rows and rows to columns on the SQL Server stand-in.
''' </summary>
Public Class PivotTests
    Implements IClassFixture(Of StandIn)

    Private ReadOnly si As StandIn
    ''' <summary>
    ''' The Score columns that become rows; Name is not listed, so it is carried along on every row.
    ''' </summary>
    Private Shared ReadOnly Quarters As String() = {"Q1", "Q2", "Q3"}

    Public Sub New(parStandIn As StandIn)
        si = parStandIn
    End Sub

    Private Shared Function Rows(parDT As DataTable) As String()
        ' Flattens each row into cell texts joined by "|", keeping the table's row order, so whole
        ' result sets can be compared as string arrays.
        Return parDT.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' Takes the StandIn as a parameter so the same Score table can be seeded on a second server of
    ''' another version.
    ''' </summary>
    Private Sub MakeScore(parSI As StandIn, parDB As String)
        parSI.Use(parDB, "CREATE TABLE Score (Name varchar(10), Q1 int, Q2 int, Q3 int)",
                  "INSERT INTO Score VALUES ('Ann', 1, 2, 3)", "INSERT INTO Score VALUES ('Bob', 4, 5, 6)")
    End Sub

    Private Sub MakeSales(parDB As String)
        si.Use(parDB, "CREATE TABLE Sales (Name varchar(10), Item varchar(10), Val int)",
               "INSERT INTO Sales VALUES ('Ann', 'Tea', 2)", "INSERT INTO Sales VALUES ('Ann', 'Cake', 5)", "INSERT INTO Sales VALUES ('Bob', 'Tea', 3)")
    End Sub

    ''' <summary>
    ''' Rows come grouped by source column first and then by source row: Q1 for Ann and Bob, then
    ''' Q2, then Q3.
    ''' </summary>
    Private Shared ReadOnly Unpivoted As String() = {"Ann|Q1|1", "Bob|Q1|4", "Ann|Q2|2", "Bob|Q2|5", "Ann|Q3|3", "Bob|Q3|6"}

    <Fact>
    Public Sub ColNameToRowDataDT_TurnsColumnsIntoRows()
        MakeScore(si, "Unpivot")
        ' The new name and value columns take the names passed in, after the carried column Name.
        Dim dt As DataTable = MSSQLDML.GetColNameToRowDataDT("Score", "Quarter", "Val", Quarters)
        Assert.Equal({"Name", "Quarter", "Val"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(Unpivoted, Rows(dt))
    End Sub

    <Fact>
    Public Sub ColNameToRowData_BothFormsByVersionGiveTheSameRows()
        MakeScore(si, "Forms")
        Dim str2005 As String = MSSQLDML.GetColNameToRowDataSqlTxt("Score", "Quarter", "Val", Quarters)
        ' The default server's version picks the form whose branches are joined with a carriage
        ' return and Union All.
        Assert.Contains(vbCr & "Union All   Select Name", str2005)
        Assert.Equal(Unpivoted, Rows(DBSQLTool.GetDBTable(str2005)))
        Assert.Equal(Unpivoted, Rows(DBSQLTool.GetDBTable(MSSQLDML.GetColNameToRowDataSqlTxt2000("Score", "Quarter", "Val", Quarters))))
        ' The where text begins with " And" and the order text is used as given, so only Ann's
        ' three rows come back, in descending quarter order.
        Assert.Equal({"Ann|Q3|3", "Ann|Q2|2", "Ann|Q1|1"}, Rows(DBSQLTool.GetDBTable(MSSQLDML.GetColNameToRowDataSqlTxt2000("Score", "Quarter", "Val", Quarters, Nothing, " And Name = 'Ann'", "Quarter Desc"))))
        Using old As New StandIn("8.00.2039")
            MakeScore(old, "Forms")
            ' The 8.00 server picks the other form; an empty name column and a Nothing value
            ' column fall back to DataName and DataVal.
            Dim str2000 As String = MSSQLDML.GetColNameToRowDataSqlTxt("Score", "", Nothing, Quarters)
            Assert.Contains(vbCrLf & " Union All " & vbCrLf, str2000)
            Assert.Equal({"Name", "DataName", "DataVal"}, DBSQLTool.GetDBTable(str2000).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        End Using
    End Sub

    <Fact>
    Public Sub ColNameToRowData_SelectTextAddsOrReplacesAndSavesToTable()
        MakeScore(si, "Options")
        ' Select text that starts with a comma is appended: Ann gives Name, Q2 and Q3 as unlisted
        ' columns, Last = 3, then Quarter Q1 and Val 1.
        Dim dt As DataTable = DBSQLTool.GetDBTable(MSSQLDML.GetColNameToRowDataSqlTxt2005("Score", "Quarter", "Val", {"Q1"}, ", Q3 As Last"))
        Assert.Equal({"Ann|2|3|3|Q1|1", "Bob|5|6|6|Q1|4"}, Rows(dt))
        ' Select text that starts with Select replaces the leading select, so the first column is
        ' renamed Who.
        dt = DBSQLTool.GetDBTable(MSSQLDML.GetColNameToRowDataSqlTxt2005("Score", "Quarter", "Val", {"Q1"}, "Select Name As Who"))
        Assert.Equal("Who", dt.Columns(0).ColumnName)
        ' Saved to a work table, the rows of the where text are read back from it in the order asked for.
        Assert.Equal({"Bob|Q3|6", "Bob|Q2|5", "Bob|Q1|4"}, Rows(MSSQLDML.GetColNameToRowDataDT("Score", "Quarter", "Val", Quarters, True, Nothing, " And Name = 'Bob'", "Quarter Desc")))
    End Sub

    <Fact>
    Public Sub ColNameToRowDataDTBySQLQuery_LeavesNoWorkTable()
        MakeScore(si, "Query")
        ' The default connection moves to another database, so the rows must come through the
        ' connection passed in.
        si.Use("QueryDefault")
        Using cn = si.Open("Query")
            Dim dt As DataTable = MSSQLDML.GetColNameToRowDataDTBySQLQuery("SELECT Name, Q1, Q2 FROM Score WHERE Name = 'Ann'", "Quarter", "Val", {"Q1", "Q2"}, parSqlCn:=cn)
            Assert.Equal({"Ann|Q1|1", "Ann|Q2|2"}, Rows(dt))
            ' Only Score is left in the database, so the work table used for the query is gone
            ' afterwards.
            Assert.Equal({"Score"}, StandIn.Col(MSSQLFun.GetAllTablesDT(cn), "name"))
        End Using
    End Sub

    <Fact>
    Public Sub RowDataToColNameDT_TurnsRowsIntoColumns()
        MakeSales("Pivot")
        ' Items that are not plain names still name their columns.
        si.Use("Pivot", "INSERT INTO Sales VALUES ('Bob', 'Old Tea', 1)", "INSERT INTO Sales VALUES ('Ann', '2023', 4)")
        ' After Name, the item values become columns in sorted order, including "Old Tea" with its
        ' space and "2023", which starts with a digit.
        Dim dt As DataTable = MSSQLDML.GetRowDataToColNameDT("Sales", "Item", "Val")
        Assert.Equal({"Name", "2023", "Cake", "Old Tea", "Tea"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' A missing name-item pair gives 0: Ann has no Old Tea and Bob has neither 2023 nor Cake.
        Assert.Equal({"Ann|4|5|0|2", "Bob|0|0|1|3"}, Rows(dt))
    End Sub

    <Fact>
    Public Sub RowDataToColName_EachFormAndSelectText()
        MakeSales("PivotForms")
        ' Every form accepts column names with or without brackets and gives Name, then Cake, then
        ' Tea.
        For Each strSql As String In {MSSQLDML.GetRowDataToColNameSqlTxt2000("Sales", "[Item]", "Val"), MSSQLDML.GetRowDataToColNameSqlTxt2005("Sales", "Item", "[Val]"), MSSQLDML.GetRowDataToColNameSqlTxt2005V1("Sales", "Item", "Val")}
            ' Ann sold Cake 5 and Tea 2, and Bob only Tea 3, so his Cake cell is 0.
            Assert.Equal({"Ann|5|2", "Bob|0|3"}, Rows(DBSQLTool.GetDBTable(strSql)))
        Next
        For Each strSql As String In {MSSQLDML.GetRowDataToColNameSqlTxt2000("Sales", "Item", "Val", "Select Name As Who, Count(*) As N", " And Val > 2", "Who Desc"),
                                      MSSQLDML.GetRowDataToColNameSqlTxt2005("Sales", "Item", "Val", "Select Name As Who, Count(*) As N", " And Val > 2", "Who Desc"),
                                      MSSQLDML.GetRowDataToColNameSqlTxt2005V1("Sales", "Item", "Val", "Select Name As Who, Count(*) As N", " And Val > 2", "Who Desc")}
            ' " And Val > 2" keeps Ann's Cake 5 and Bob's Tea 3, so each name has N = 1; "Who
            ' Desc" puts Bob first.
            Assert.Equal({"Bob|1|0|3", "Ann|1|5|0"}, Rows(DBSQLTool.GetDBTable(strSql)))
        Next
        ' Without a leading Select, the extra text is added after Name, and the rows come back Ann
        ' then Bob.
        Assert.Equal({"Ann|1|5|0", "Bob|1|0|3"}, Rows(DBSQLTool.GetDBTable(MSSQLDML.GetRowDataToColNameSqlTxt("Sales", "Item", "Val", ", Count(*) As N", " And Val > 2"))))
        Assert.Equal({"Bob", "Ann"}, StandIn.Col(DBSQLTool.GetDBTable(MSSQLDML.GetRowDataToColNameSqlTxt("Sales", "Item", "Val", "Select Name As Who", Nothing, "Who Desc")), "Who"))
    End Sub

    <Fact>
    Public Sub RowDataToColNameDTBySQLQuery_LeavesNoWorkTable()
        MakeSales("PivotQuery")
        si.Use("PivotQueryDefault")
        Using cn = si.Open("PivotQuery")
            ' Only the query's rows are pivoted: Val > 2 leaves Ann's Cake 5 and Bob's Tea 3.
            Dim dt As DataTable = MSSQLDML.GetRowDataToColNameDTBySQLQuery("SELECT Name, Item, Val FROM Sales WHERE Val > 2", "Item", "Val", parSqlCn:=cn)
            Assert.Equal({"Ann|5|0", "Bob|0|3"}, Rows(dt))
            ' Only Sales is left in the database, so the work table is gone afterwards.
            Assert.Equal({"Sales"}, StandIn.Col(MSSQLFun.GetAllTablesDT(cn), "name"))
        End Using
    End Sub

End Class
