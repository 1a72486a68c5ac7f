' Part of the SQL Server stand-in (a plain stand-in for SQL Server for tests and the example), not SQL Server.
Imports System.Net
Imports System.Net.Sockets

''' <summary>Listens on 127.0.0.1 and serves each TDS client on its own thread over one SQLite database.</summary>
Public Class StandInServer
    Implements IDisposable

    Private ReadOnly SchemaPath, DatabaseFile As String
    Private ReadOnly Clients As New List(Of TcpClient)
    Private Listener As TcpListener
    Private Eng As Engine
    Private NextSpid As Integer = 51

    ''' <param name="port">0 picks a free port.</param>
    ''' <param name="databaseFile">Nothing: a fresh in-memory database; a file is kept across starts.</param>
    Public Sub New(port As Integer, schemaPath As String, Optional databaseFile As String = Nothing)
        _Port = port : Me.SchemaPath = schemaPath : Me.DatabaseFile = databaseFile
    End Sub

    Public ReadOnly Property Port As Integer

    ''' <summary>Creates the database, loads the schema and starts listening in the background.</summary>
    Public Sub Start()
        Eng = New Engine(DatabaseFile)
        Eng.LoadSchema(SchemaPath)
        Listener = New TcpListener(IPAddress.Loopback, _Port)
        Listener.Start()
        _Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim c = Listener.AcceptTcpClient()
                c.NoDelay = True
                SyncLock Clients : Clients.Add(c) : End SyncLock
                Dim s As New TdsSession(c, Eng, Interlocked.Increment(NextSpid))
                Dim t As New Thread(Sub()
                                        s.Run()
                                        SyncLock Clients : Clients.Remove(c) : End SyncLock
                                    End Sub) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is InvalidOperationException   ' also ObjectDisposedException
            ' stopped
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener?.Stop()
        SyncLock Clients
            For Each c In Clients : c.Close() : Next
            Clients.Clear()
        End SyncLock
        If Eng IsNot Nothing Then SyncLock Eng.Gate : Eng.Dispose() : End SyncLock
    End Sub
End Class
