' The server tests share the library's one default connection string, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in in this process on a free port; each test works in its own
''' database, made on first use.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Server As StandInServer

    Public Sub New()
        Me.New("10.50.1600.1")
    End Sub

    Friend Sub New(parVersion As String, Optional parFragmentation As Double = 0)
        Server = New StandInServer(0, Nothing, parVersion, parFragmentation)
        Server.Start()
    End Sub

    Public Function ConnStr(parDB As String) As String
        Return "Server=127.0.0.1," & Server.Port & ";Initial Catalog=" & parDB & ";User ID=sa;Password=x;Encrypt=False"
    End Function

    ''' <summary>Points the default connection at parDB and runs the SQL there.</summary>
    Public Sub Use(parDB As String, ParamArray parSql As String())
        DBSQLTool.ConnectionString = ConnStr(parDB)
        For Each strSql As String In parSql
            DBSQLTool.GetDBExec(strSql)
        Next
    End Sub

    Public Function Open(parDB As String) As SqlConnection
        Dim cn As New SqlConnection(ConnStr(parDB))
        cn.Open()
        Return cn
    End Function

    Public Shared Function Col(parDT As DataTable, parCol As String) As String()
        Return parDT.Rows.Cast(Of DataRow).Select(Function(r) r(parCol).ToString()).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        SqlConnection.ClearAllPools()
    End Sub

End Class
