''' <summary>
''' Runs SQL on SQL Server. A call that passes no connection runs on a new default connection made
''' from ConnectionString; a connection passed closed is opened and closed again, and a passed
''' transaction is used.
''' </summary>
Public Class DBSQLTool

    ''' <summary>
    ''' The connection string of the default connection, set once by the caller.
    ''' </summary>
    Public Shared Property ConnectionString As String

    ''' <summary>
    ''' Runs the SQL and returns the number of rows it changed.
    ''' </summary>
    Public Shared Function GetDBExec(ByVal parSqlTxt As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As Integer
        Return RunCommand(parSqlTxt, parParams, parSqlCn, parSqlTrans, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>
    ''' Runs the SQL and returns the rows of its first result.
    ''' </summary>
    Public Shared Function GetDBTable(ByVal parSqlTxt As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
        Return RunCommand(parSqlTxt, parParams, parSqlCn, parSqlTrans,
                          Function(cmd)
                              Dim dt As New DataTable
                              Using da As New SqlDataAdapter(cmd)
                                  da.Fill(dt)
                              End Using
                              Return dt
                          End Function)
    End Function

    ''' <summary>
    ''' Runs the SQL and returns the first column of its first row as text; NULL and no row give "".
    ''' </summary>
    Public Shared Function GetDBVal(ByVal parSqlTxt As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As String
        Return RunCommand(parSqlTxt, parParams, parSqlCn, parSqlTrans, Function(cmd) cmd.ExecuteScalar() & "")
    End Function

    Private Shared Function RunCommand(Of T)(ByVal parSqlTxt As String, ByVal parParams As DBBaseTool.ParameterCollection, ByVal parSqlCn As SqlConnection, ByVal parSqlTrans As SqlTransaction, ByVal parRun As Func(Of SqlCommand, T)) As T
        Dim cn As SqlConnection = If(parSqlCn, New SqlConnection(ConnectionString))
        Dim openHere As Boolean = (cn.State = ConnectionState.Closed)
        If openHere Then cn.Open()
        Try
            Using cmd As New SqlCommand(parSqlTxt, cn, parSqlTrans)
                If parParams IsNot Nothing Then cmd.Parameters.AddRange(parParams.ToArray())
                Try
                    Return parRun(cmd)
                Finally
                    ' A parameter belongs to one command at a time, so it is freed for the next call.
                    cmd.Parameters.Clear()
                End Try
            End Using
        Finally
            If openHere Then cn.Close()
            If parSqlCn Is Nothing Then cn.Dispose()
        End Try
    End Function

End Class
