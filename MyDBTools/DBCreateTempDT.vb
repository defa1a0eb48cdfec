''' <summary>
''' Work tables on SQL Server named after the date and time they are made.
''' </summary>
Public Class DBCreateTempDT

    Private Shared intTempNo As Integer

    ''' <summary>
    ''' The prefix, the current date and time to the millisecond and a number counted within the
    ''' process, e.g. ZTemp20261216093015123_1, so no two calls give the same name.
    ''' </summary>
    Public Shared Function GetTempTableNameByDateTime(ByVal parPrefix As String) As String
        Return parPrefix & Now.ToString("yyyyMMddHHmmssfff") & "_" & Threading.Interlocked.Increment(intTempNo)
    End Function

    ''' <summary>
    ''' Drops the table.
    ''' </summary>
    Public Shared Sub DropSqlTempTable(ByVal parTableName As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        DBSQLTool.GetDBExec(" Drop Table " & parTableName, Nothing, parSqlCn, parSqlTrans)
    End Sub

    ''' <summary>
    ''' Stores the rows of the SQL in a new table named by GetTempTableNameByDateTime and returns
    ''' the table's name.
    ''' </summary>
    Public Shared Function GetSqlTempDTName(ByVal parSqlTxt As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        Dim strTableName As String = GetTempTableNameByDateTime("ZTemp")
        DBSQLTool.GetDBExec(" Select * Into " & strTableName & " From (" & vbCrLf & parSqlTxt & vbCrLf & " ) DS ", Nothing, parSqlCn, parSqlTrans)
        Return strTableName
    End Function

End Class
