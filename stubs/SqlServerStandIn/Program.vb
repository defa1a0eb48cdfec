' A stand-in for Microsoft SQL Server, not the real server: it speaks TDS and runs the T-SQL it
' gets on SQLite. Start: dotnet run --project stubs/SqlServerStandIn -- --port 14330
'   --port N           where it listens on 127.0.0.1 (default 14330)
'   --data DIR         the folder of the databases, one SQLite file <name>.db each
'   --version V        what SERVERPROPERTY('ProductVersion') answers (default 10.50.1600.1)
'   --fragmentation N  the fragmentation in percent each index reports until it is rebuilt
Module Program

    Sub Main(args As String())
        Dim opts As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 2 Step 2
            opts(args(i).TrimStart("-"c).ToLowerInvariant()) = args(i + 1)
        Next
        Dim server As New StandInServer(CInt(If(opts.GetValueOrDefault("port"), "14330")),
                                        opts.GetValueOrDefault("data"),
                                        If(opts.GetValueOrDefault("version"), "10.50.1600.1"),
                                        Val(If(opts.GetValueOrDefault("fragmentation"), "0")))
        server.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & server.Port & ", databases in " & server.DataFolder & ", version " & server.Version & "; Ctrl+C stops it.")
        Dim stopped As New Threading.ManualResetEventSlim()
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopped.Set()
                                           End Sub
        stopped.Wait()
        server.Stop()
    End Sub

End Module
