''' <summary>
''' Builds T-SQL text to create or drop an index on one column. It only returns strings and runs
''' nothing.
''' </summary>
Public Class MSSQLIndex
    Public Shared Function GetCreateIndexSql(parTableName As String _
                                           , parColName As String _
                                           , Optional parUniqueFlag As Boolean = False _
                                           , Optional parCousterdFlag As Boolean = False _
                                           , Optional parIndexName As String = Nothing) As String
        Dim strSql As String
        ' With no name given, one is formed from the table and column, so Orders and CustId give
        ' idx_Orders_CustId.
        If String.IsNullOrEmpty(parIndexName) Then
            parIndexName = "idx_" & parTableName & "_" & parColName & ""
        End If
        strSql = " Create "
        ' UNIQUE is appended before CLUSTERED, the order T-SQL requires, so both flags give Create
        ' UNIQUE CLUSTERED Index.
        If (parUniqueFlag) Then strSql &= " UNIQUE "
        If (parCousterdFlag) Then strSql &= " CLUSTERED "

        strSql = strSql & _
        " Index " & parIndexName & " On " & parTableName & "(" & parColName & ")"

        Return strSql
    End Function

    Public Shared Function GetDropIndexSql(parTableName As String, parIndexName As String) As String
        Dim strSql As String
        ' Uses the table.index form, so the index name must match the one used when it was
        ' created.
        strSql = " Drop Index " & parTableName & "." & parIndexName
        Return strSql
    End Function

End Class
