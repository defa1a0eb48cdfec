''' <summary>
''' The jobs that write query text: column metadata, rows to a string and the clear-log texts
''' that ClearDBLog runs.
''' </summary>
Public Class SqlTextTests

    <Fact>
    Public Sub AllColFrmSQL_BothFormsTakeDatabaseWhereAndOrder()
        ' Both forms are given a table name with a quote and a database name with a closing
        ' bracket.
        For Each strSql As String In {MSSQLFun.GetAllColFrmSQL2000("O'x", "My]DB", Nothing, " And a.colid > 1", "a.name"),
                                      MSSQLFun.GetAllColFrmSQL2005("O'x", "My]DB", Nothing, " And a.colid > 1", "a.name")}
            Assert.StartsWith(" Select Top 100 Percent", strSql)
            ' The database name is bracketed with its ] doubled, so every system table is read
            ' from that database.
            Assert.Contains("FROM [My]]DB].dbo.syscolumns a", strSql)
            Assert.Contains("Join [My]]DB].dbo.sysobjects d on a.id=d.id", strSql)
            Assert.Contains("(SELECT 1 FROM [My]]DB].dbo.sysobjects where xtype='PK'", strSql)
            ' The quote in the table name is doubled; the table filter comes before the caller's
            ' where text, and the order text ends the query.
            Assert.EndsWith(" Where 1=1 " & vbCrLf & " And d.name='O''x'" & vbCrLf & " And a.colid > 1 Order By a.name", strSql)
        Next
        Assert.Contains("left join [My]]DB].dbo.sysproperties g", MSSQLFun.GetAllColFrmSQL2000("T", "My]DB"))
        ' The forms differ in where they read column descriptions from: sysproperties or
        ' sys.extended_properties.
        Assert.Contains("left join [My]]DB].sys.extended_properties g", MSSQLFun.GetAllColFrmSQL2005("T", "My]DB"))
    End Sub

    <Fact>
    Public Sub AllColFrmSQL_NoDatabaseNoTableDefaultOrder()
        ' With no table and an empty database name, the query has no database prefix, no table
        ' filter and ordering by colorder.
        Dim strSql As String = MSSQLFun.GetAllColFrmSQL2005(Nothing, "")
        Assert.Contains("FROM syscolumns a", strSql)
        Assert.DoesNotContain("d.name=", strSql)
        Assert.EndsWith(" Where 1=1 " & vbCrLf & " Order By  a.colorder  " & vbCrLf, strSql)
    End Sub

    <Fact>
    Public Sub MultipleRowsToStringSql_ListsDistinctValuesWithTheWhereText()
        Dim strSql As String = MSSQLDML.GetMultipleRowsToStringSql("City", "Shop", " And Id > 2")
        ' A null value is shown as [N/A], and the values are joined into @result with ", " between
        ' them.
        Assert.Contains("SELECT    @result = coalesce(@result + ', ', '') +  '['+ IsNull([City], 'N/A') +']' ", strSql)
        ' The where text is added after "Where 1=1", so it has to begin with " And".
        Assert.Contains("Select Distinct [City]" & vbCrLf & "               From Shop" & vbCrLf & "               Where 1=1  And Id > 2", strSql)
    End Sub

    ''' <summary>
    ''' The text with its -- comments cut off, as the server reads it.
    ''' </summary>
    Private Shared Function LiveSql(parSql As String) As String
        ' Keeps only the part of each line before the first "--", so commented-out statements are
        ' ignored in the order checks below.
        Return String.Join(vbLf, parSql.Split(vbLf).Select(Function(s) s.Split("--")(0)))
    End Function

    <Fact>
    Public Sub ClearDBLogTexts_ByVersion()
        ' The 2000 text truncates the log and then shrinks file 2 to 20.
        Assert.Equal(" BACKUP TRANSACTION Sales WITH TRUNCATE_ONLY " & vbCrLf & " DBCC SHRINKFILE(2,20) ", MSSQLDML.ClearDBLogBySql2000("Sales"))
        Assert.StartsWith(" BACKUP LOG Sales WITH NO_LOG " & vbCrLf & " DBCC SHRINKFILE(2, 20)", MSSQLDML.ClearDBLogBySql2005("Sales"))
        Dim strLive As String = LiveSql(MSSQLDML.ClearDBLogBySql2008("Sales"))
        Dim intSimple As Integer = strLive.IndexOf(" ALTER DATABASE Sales SET RECOVERY SIMPLE with no_wait ;")
        ' USE must come first so the later statements run inside the database being cleared.
        Assert.True(strLive.IndexOf(" USE Sales;") = 0 AndAlso intSimple > 0)
        Assert.True(strLive.IndexOf(" dbcc shrinkdatabase(Sales) ;") > intSimple)
        ' The shrink and the switch back to FULL both come after the switch to SIMPLE.
        Assert.True(strLive.IndexOf(" ALTER DATABASE Sales SET RECOVERY FULL with no_wait ;") > intSimple)
        ' The 2008 R2 text is the same as the 2008 text.
        Assert.Equal(MSSQLDML.ClearDBLogBySql2008("Sales"), MSSQLDML.ClearDBLogBySql2008R2("Sales"))
    End Sub

End Class
