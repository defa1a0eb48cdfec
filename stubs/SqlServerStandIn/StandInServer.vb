' A stand-in for Microsoft SQL Server, not the real server: it listens for TDS clients and keeps
' what belongs to the whole server (settings, linked servers, recovery models, rebuilt indexes).

Public Class StandInServer
    Implements IDisposable

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property DataFolder As String
    ''' <summary>What SERVERPROPERTY('ProductVersion') answers; "" answers NULL.</summary>
    Public ReadOnly Property Version As String
    ''' <summary>The avg_fragmentation_in_percent each index reports until it is rebuilt.</summary>
    Public ReadOnly Property Fragmentation As Double
    ''' <summary>Linked servers by name, each with its login's remote user or Nothing.</summary>
    Public ReadOnly Property LinkedServers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property RecoveryModels As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Rebuilt As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private listener As TcpListener
    Friend ReadOnly Clients As New List(Of TcpClient)

    ''' <param name="port">0 takes a free port, which Port then tells.</param>
    Public Sub New(Optional port As Integer = 14330, Optional dataFolder As String = Nothing, Optional version As String = "10.50.1600.1", Optional fragmentation As Double = 0)
        Me.Port = port
        Me.DataFolder = If(dataFolder, IO.Path.Combine(IO.Path.GetTempPath(), "SqlServerStandIn-" & Guid.NewGuid().ToString("N")))
        IO.Directory.CreateDirectory(Me.DataFolder)
        Me.Version = version
        Me.Fragmentation = fragmentation
    End Sub

    Public Sub Start()
        listener = New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        _Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim accept As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim client As TcpClient = listener.AcceptTcpClient()
                        SyncLock Clients
                            Clients.Add(client)
                        End SyncLock
                        Dim session As New Threading.Thread(Sub() Call New TdsSession(Me, client).Run()) With {.IsBackground = True}
                        session.Start()
                    Loop
                Catch ex As SocketException
                Catch ex As ObjectDisposedException
                End Try
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    ''' <summary>Stops listening and ends every session.</summary>
    Public Sub [Stop]()
        listener?.Stop()
        SyncLock Clients
            Clients.ForEach(Sub(c) c.Close())
            Clients.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>SERVERPROPERTY: the version, what this machine tells, or NULL.</summary>
    Friend Function ServerProperty(name As String) As Object
        Select Case name.ToUpperInvariant()
            Case "PRODUCTVERSION" : Return If(Version = "", Nothing, Version)
            Case "MACHINENAME", "SERVERNAME", "COMPUTERNAMEPHYSICALNETBIOS" : Return Environment.MachineName
            Case "PROCESSID" : Return Environment.ProcessId
            Case Else : Return Nothing
        End Select
    End Function

End Class
