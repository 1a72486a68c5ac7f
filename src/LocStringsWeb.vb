' Loads every LocStrings row into memory at construction and serves texts by code and language
' from that list. The connection opened here stays open until Dispose closes and releases it.
Imports Sydadex.Base.Enumerati
Imports Sydadex.Base.Objects.Anags
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared.Logs
Imports Dapper

Public Class LocStringsWeb
    Implements IDisposable

    Private ReadOnly _DBConn As SqlClient.SqlConnection = Nothing
    Private ReadOnly _Items As List(Of LocString)
    Private disposedValue As Boolean

    Public Function GetText(Codice As Long, Lingua As Lingua, Optional ReplaceCRLF As String = Nothing) As String
        Try
            Dim x As String = _Items.FirstOrDefault(Function(i) i.Codice = Codice AndAlso i.CodLingua = Lingua)?.Testo
            ' A missing text becomes empty. "<CRLF>" becomes ReplaceCRLF, or vbCrLf when that is
            ' empty, then the result is trimmed: "A<CRLF>B " with "<br>" gives "A<br>B".
            Return If(x, String.Empty).Replace("<CRLF>", If(String.IsNullOrEmpty(ReplaceCRLF), vbCrLf, ReplaceCRLF)).Trim
        Catch ex As Exception
            ' The message goes to the database log and the full exception to the file log; callers
            ' get an empty string instead of an exception.
            Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Database, ex.Message)
            Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.File, , ex)
            Return String.Empty
        End Try
    End Function

    Public Sub New(DBParams As SqlServerRepository.DBParams)
        Dim DB As SqlServerRepository = New SqlServerRepository
        _DBConn = DB.OpenDBConn(DBParams)

        Dim Sql As String = String.Format("SELECT * FROM {0}", "LocStrings")
        _Items = _DBConn.Query(Of LocString)(Sql).ToList

    End Sub


    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    ' - close connection, then dispose it
                    _DBConn.Close()
                End If
                _DBConn.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
