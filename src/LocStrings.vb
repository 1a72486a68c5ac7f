' Loads every localized text for one language from LocStrings into an in-memory table when
' constructed, then answers GetText from that table without further queries. The connection opened
' by the constructor stays open until Dispose, which also drops the table.
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.[Shared]

Public Class LocStrings
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private ReadOnly _Lingua As Base.Enumerati.Lingua
    ''' <summary>
    ''' Maps Codice to Testo for _Lingua only; filled once by InitList.
    ''' </summary>
    Private _htLocStrings As Hashtable = Nothing

#Region " Private "

    Private Sub InitList()
        Dim SqlCmd As String

        ' {4:D} writes the language enum as its number, so CodLingua is compared with an integer.
        SqlCmd = String.Format("SELECT {0}, {1} FROM {2} WHERE {3} = {4:D}", _
                               "Codice", _
                               "Testo", _
                               "LocStrings", _
                               "CodLingua", _
                               _Lingua)

        _htLocStrings = New MSSqlServer().GetHashTable(SqlCmd, "Codice", "Testo", _DBConn)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the text for Codice with each &lt;CRLF&gt; marker replaced by a line break, or by
    ''' ReplaceCRLF when given, then trimmed; e.g. A&lt;CRLF&gt;B with " / " gives "A / B".
    ''' </summary>
    Public Function GetText(ByVal Codice As Int64, _
                            Optional ByVal ReplaceCRLF As String = Nothing) As String
        Dim Text As String

        Try
            ' A missing key yields Nothing from the Hashtable and ToString then throws; the
            ' handler logs the error and returns an empty string instead.
            Text = _htLocStrings(Codice).ToString
        Catch ex As Exception
            Text = String.Empty
            Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Both, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Exception, Nothing, ex, Nothing)
        End Try

        If String.IsNullOrEmpty(ReplaceCRLF) Then
            Return Text.Replace("<CRLF>", vbCrLf).Trim
        Else
            Return Text.Replace("<CRLF>", ReplaceCRLF).Trim
        End If
    End Function

#Region " IDisposable Support "

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams,
                   ByVal Lingua As Base.Enumerati.Lingua)
        ' _Lingua must be set before InitList, whose query filters on it.
        _Lingua = Lingua
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout)
        InitList()
    End Sub

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                End If
                _DBConn.Dispose()
                _DBConn = Nothing

                If _htLocStrings IsNot Nothing Then
                    _htLocStrings = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
