Imports System.Data.SqlClient
Imports System.IO
Imports SqlServerStandIn

''' <summary>
''' Starts the SQL Server stand-in on a free port with a fresh database built from src/Database,
''' and gives the connection settings that a caller hands to the library. One per test class.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Private ReadOnly _Server As StandInServer

    Public ReadOnly Property DBParams As MSSqlServer.DBParams

    Public Sub New()
        Dim Dir As New DirectoryInfo(AppContext.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(Dir.FullName, "src", "Database"))
            Dir = Dir.Parent
        Loop
        _Server = New StandInServer(0, Path.Combine(Dir.FullName, "src", "Database"))
        _Server.Start()
        DBParams = New MSSqlServer.DBParams("127.0.0.1," & _Server.Port, "Anag", "sa", "test")
    End Sub

    ''' <summary>Runs SQL of a test's own on the stand-in, with Values bound in order as @P0, @P1, ...; gives the first column of the first row, if any.</summary>
    Public Function Exec(SQL As String, ParamArray Values() As Object) As Object
        Using Conn As New SqlConnection(DBParams.ConnectionString), Cmd As New SqlCommand(SQL, Conn)
            For i As Integer = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("@P" & i, If(Values(i), DBNull.Value))
            Next
            Conn.Open()
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Server.Dispose()
    End Sub

End Class
