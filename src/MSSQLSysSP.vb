' Adds or removes a SQL Server linked server by building a guarded T-SQL batch and passing it to
' GetDBExec with the optional connection. Each public Sub calls its private text builder, which
' quotes values through SqlLiteral. The batch checks sys.servers first, so adding a server that
' already exists, or dropping one that is absent, runs no procedure.
Imports System.Text
Imports System.Data.SqlClient
Imports MyDBTools.DBSQLTool


Public Class MSSQLSysSP
    Public Shared Sub AddLinkedServer(parSqlSrvName As String, parSqlSrvAcc As String, parSqlSrvPass As String, Optional parSqlCn As SqlConnection = Nothing)
        Dim strSql As String
        strSql = GetAddLinkedServerSqlTxt(parSqlSrvName, parSqlSrvAcc, parSqlSrvPass)
        GetDBExec(strSql, Nothing, parSqlCn)
    End Sub

    Private Shared Function SqlLiteral(parValue As String) As String
        ' Doubles single quotes so a value stays inside a T-SQL string literal, e.g. O'Brien
        ' becomes O''Brien.
        Return Replace(parValue, "'", "''")
    End Function

    Private Shared Function GetAddLinkedServerSqlTxt(parSqlSrvName As String, parSqlSrvAcc As String, parSqlSrvPass As String) As String
        Dim sqlBuilder As New StringBuilder
        With sqlBuilder
            ' server_id 0 is the local server, so only linked server entries can match the name.
            .Append("IF Not EXISTS (SELECT srv.name FROM sys.servers srv WHERE srv.server_id != 0 AND srv.name = N'" & SqlLiteral(parSqlSrvName) & "')" & vbCrLf)
            .Append("   Begin" & vbCrLf)
            .Append("       EXEC sp_addlinkedserver   '" & SqlLiteral(parSqlSrvName) & "', N'SQL Server'" & vbCrLf)
            ' With useself 'false' and a NULL local login, every local login connects through the
            ' given remote account and password.
            .Append("       EXEC sp_addlinkedsrvlogin '" & SqlLiteral(parSqlSrvName) & "', 'false', NULL, '" & SqlLiteral(parSqlSrvAcc) & "', '" & SqlLiteral(parSqlSrvPass) & "' " & vbCrLf)
            .Append("   End" & vbCrLf)
        End With
        Return sqlBuilder.ToString
    End Function


    Public Shared Sub DropLinkedServer(parSqlSrvName As String, Optional parSqlSrvAcc As String = Nothing, Optional parSqlSrvPass As String = Nothing, Optional parSqlCn As SqlConnection = Nothing)
        Dim strSql As String
        strSql = GetDropLinkedServerSqlTxt(parSqlSrvName, parSqlSrvAcc, parSqlSrvPass)
        GetDBExec(strSql, Nothing, parSqlCn)
    End Sub

    Private Shared Function GetDropLinkedServerSqlTxt(parSqlSrvName As String, Optional parSqlSrvAcc As String = Nothing, Optional parSqlSrvPass As String = Nothing) As String
        Dim sqlBuilder As New StringBuilder
        With sqlBuilder
            .Append("IF EXISTS (SELECT srv.name FROM sys.servers srv WHERE srv.server_id != 0 AND srv.name = N'" & SqlLiteral(parSqlSrvName) & "')" & vbCrLf)
            ' droplogins also removes the server's login mappings, so the mapping added by
            ' GetAddLinkedServerSqlTxt does not block the drop.
            .Append("   EXEC sp_dropserver @server=N'" & SqlLiteral(parSqlSrvName) & "', @droplogins='droplogins'" & vbCrLf)
        End With
        Return sqlBuilder.ToString
    End Function

End Class
