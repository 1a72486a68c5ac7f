' Supplies descriptions of shared coded values, identified by a type code and a code, for a single
' language. The constructor opens a connection and loads every row for that language into an
' in-memory table. OnMemoryItemList and GetOnMemoryItemDescr answer from that cache, while
' GetItemDescr queries the database on each call. The connection stays open until Dispose closes
' and releases it together with the cache.
Imports System.Data.SqlClient
Imports Sydadex.Anag.AnagCommon
Imports Sydadex.Base
Imports Sydadex.Base.Xml
Imports Sydadex.DB.SqlServer
Public Class InfoComuni
  Implements IDisposable

  Private _DBConn As SqlClient.SqlConnection = Nothing
  ''' <summary>
  ''' Loaded once by the constructor with the CodTipo, Codice and Descrizione columns of the chosen
  ''' language only.
  ''' </summary>
  Private _dtInfoComuni As DataTable = Nothing
  Private ReadOnly _Lingua As Enumerati.Lingua

  ''' <summary>
  ''' Clone copies only the schema, then the matching rows are imported, so the result is separate
  ''' from the cache; Filter and Sort use DataTable.Select expression syntax, and leaving both
  ''' Nothing returns every row.
  ''' </summary>
  Public Function OnMemoryItemList(Optional ByVal Filter As String = Nothing, _
                                   Optional ByVal Sort As String = Nothing) As DataTable
    OnMemoryItemList = _dtInfoComuni.Clone
    OnMemoryItemList.TableName = "InfoComuni"
    Dim dRows() As DataRow = _dtInfoComuni.Select(Filter, Sort)
    For Each drItm As DataRow In dRows
      OnMemoryItemList.ImportRow(drItm)
    Next
  End Function

  ''' <summary>
  ''' Empty or missing Fields gives *, e.g. Fields {"CodTipo","Codice"} and Filter "CodLingua = 1"
  ''' give "SELECT CodTipo,Codice FROM InfoComuni WHERE CodLingua = 1".
  ''' </summary>
  Private Function ItemList(Optional ByVal Fields() As String = Nothing, _
                            Optional ByVal Filter As String = Nothing, _
                            Optional ByVal Sort As String = Nothing) As DataTable

    Dim ItmSQL As String = String.Format( _
        "SELECT {0} FROM {1}", _
        If((Fields Is Nothing) OrElse (Fields.Length = 0), "*", String.Join(",", Fields)), "InfoComuni")
    If Not String.IsNullOrEmpty(Filter) Then
      ItmSQL += String.Format(" WHERE {0}", Filter)
    End If 'Not String.IsNullOrEmpty(Filter)
    If Not String.IsNullOrEmpty(Sort) Then
      ItmSQL += String.Format(" ORDER BY {0}", Sort)
    End If 'Not String.IsNullOrEmpty(Sort)

    Return _
      New Sydadex.DB.SqlServer.MSSqlServer().GetDataTable(ItmSQL, _DBConn, New String() {"CodTipo", "Codice"}, 360, Nothing)
  End Function

  ''' <summary>
  ''' The cache already holds one language, so only type and code are filtered, e.g. "CodTipo = 3
  ''' AND Codice = 7"; the first match is returned trimmed, otherwise an empty string.
  ''' </summary>
  Public Function GetOnMemoryItemDescr(ByVal CodTipo As Short, ByVal Codice As Short) As String
    Dim drItms() As DataRow = _dtInfoComuni.Select( _
      String.Format("{0} = {1} AND {2} = {3}", "CodTipo", CodTipo, "Codice", Codice))
    If drItms.Length <> 0 Then
      Return (drItms(0)("Descrizione")).ToString.Trim
    Else
      Return String.Empty
    End If
  End Function


  Public Function GetItemDescr(ByVal CodTipo As Short, ByVal Codice As Short) As String
    ' {3:D} writes the language enum as its number.
    Dim ItmSQL As String = String.Format( _
      "SELECT TOP 1 {0} FROM {1} WHERE {2} = {3:D} AND {4} = {5} AND {6} = {7}", _
      "Descrizione", "InfoComuni", "CodLingua", _Lingua, "CodTipo", CodTipo, "Codice", Codice)
    Dim Desc As Object = New Sydadex.DB.SqlServer.MSSqlServer().ExecuteScalar(ItmSQL, _DBConn)
    ' Both no row (Nothing) and a NULL description (DBNull) give an empty string.
    If (Not Desc Is Nothing) AndAlso (Not IsDBNull(Desc)) Then
      Return Desc.ToString.Trim
    Else
      Return String.Empty
    End If
  End Function

  Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams, _
                 ByVal Lingua As Sydadex.Base.Enumerati.Lingua)
    _Lingua = Lingua
    Dim FiltroLingua As String = String.Format("{0} = {1:D}", "CodLingua", _Lingua)
    ' The connection must be open before ItemList runs, since ItemList uses _DBConn.
    _DBConn = New Sydadex.DB.SqlServer.MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
    _dtInfoComuni = Me.ItemList(New String() {"CodTipo", "Codice", "Descrizione"}, FiltroLingua)
  End Sub

  Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' The connection is closed when it is open, and released either way, as is the cached
        ' table.
        If _DBConn.State = ConnectionState.Open Then
          _DBConn.Close()
        End If
        _DBConn.Dispose()
        _DBConn = Nothing
        If Not _dtInfoComuni Is Nothing Then
          _dtInfoComuni.Dispose()
          _dtInfoComuni = Nothing
        End If
      End If
    End If
    ' Set on every call, so a repeated Dispose does nothing.
    Me.disposedValue = True
  End Sub

  ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
    Dispose(True)
    ' Cleanup has already run, so no finalizer call is needed for this object.
    GC.SuppressFinalize(Me)
  End Sub
End Class
