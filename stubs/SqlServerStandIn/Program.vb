' Part of the SQL Server stand-in (a plain stand-in for SQL Server for tests and the example), not SQL Server.

''' <summary>Usage: SqlServerStandIn port [schemaPath [databaseFile]]; schemaPath defaults to src/Database.</summary>
Module Program

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        Dim schema = If(args.Length > 1, args(1), Path.Combine(Directory.GetCurrentDirectory(), "src", "Database"))
        Using server As New StandInServer(port, schema, If(args.Length > 2, args(2), Nothing))
            server.Start()
            Console.WriteLine("listening on 127.0.0.1," & server.Port)
            Dim stopped As New ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(s, e)
                                                   e.Cancel = True
                                                   stopped.Set()
                                               End Sub
            stopped.WaitOne()
        End Using
    End Sub

End Module
