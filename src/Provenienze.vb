Imports Sydadex.DB.SqlServer

''' <summary>
''' Classe di gestione Provenienze
''' </summary>
Public Class Provenienze
  Implements IDisposable

#Region "Structures, Enumerations"
  ''' <summary>
  ''' Struttura per definizione singola unità
  ''' </summary>
  Public Structure Provenienza
    Public ID As Integer
    Public Codice As String
    Public Descrizione As String
    Public TimeStamp As Object
    Public Sub SetDefault()
      Me.ID = -1
      Me.Codice = String.Empty
      Me.Descrizione = String.Empty
      Me.TimeStamp = Nothing
    End Sub
  End Structure
#End Region

#Region "Private"
  ''' <summary>
  ''' Connessione al DB
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing
#End Region

#Region "New, Dispose"
  ''' <summary>
  ''' New
  ''' </summary>
  ''' <param name="DBParams">Parametri di connessione SqlServer</param>
  Sub New(ByVal DBParams As MSSqlServer.DBParams)
    'inizializza
    _DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
  End Sub

  ''' <summary>
  ''' IDisposable
  ''' </summary>
  ''' <param name="disposing"></param>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        If _DBConn.State = ConnectionState.Open Then
          _DBConn.Close()
        End If
        _DBConn.Dispose()
        _DBConn = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

  ''' <summary>
  ''' Dispose
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#Region "Public Functions"
  ''' <summary>
  ''' Verifica che il codice fornito sia un codice non ancora utilizzato
  ''' </summary>
  ''' <param name="Codice"></param>
  ''' <param name="ItemID"></param>
  ''' <returns></returns>
  Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer) As Boolean
    'se vuoto ritorna ok
    If String.IsNullOrEmpty(Codice) Then Return True
    'se in edit
    Dim SQL As String
    If ItemID = -1 Then
      'in add
      SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", "Provenienza", Codice.Trim.Replace("'", "''"))
    Else
      SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDProvenienza <> {1} AND Codice = '{2}'", "Provenienza", ItemID, Codice.Trim.Replace("'", "''"))
    End If
    'se esiste ritorna errato
    Return CInt(New MSSqlServer().ExecuteScalar(SQL, _DBConn)) = 0
  End Function

  ''' <summary>
  ''' Restituisce l'ID partendo da codice
  ''' </summary>
  ''' <param name="Codice">Codice Provenienza</param>
  ''' <returns></returns>
  Public Function GetItemID(ByVal Codice As String, Optional MakeItem As Boolean = False) As Integer
    'controllo codice vuoto
    If String.IsNullOrEmpty(Codice) Then Return -1
    'prepara comando sql
    Dim SQL As String = String.Format("SELECT IDProvenienza FROM {0} WHERE Codice = '{1}'", "Provenienza", Codice.Trim.Replace("'", "''"))
    'carica 
    Dim Obj As Object = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
    'se vuoto ritorna -1
    Dim ItemID As Integer = -1
    'se restituito qualcosa
    If Obj IsNot Nothing Then ItemID = CInt(Obj)
    'se non trovato e richiesto creazione
    If ItemID = -1 Then
      If MakeItem Then
        Dim Item As Provenienza
        Item.SetDefault()
        Item.Codice = Codice.Trim
        Item.Descrizione = "Provenienza " & Codice
        Call AddItem(Item)
        ItemID = Item.ID
      End If
    End If
    'ritorna
    Return ItemID
  End Function

  ''' <summary>
  ''' Restituisce l'unità individuata da ID
  ''' </summary>
  ''' <param name="IDProvenienza">ID unità da estrarre</param>
  ''' <returns></returns>
  Public Function GetItem(ByVal IDProvenienza As Integer) As Provenienza
    'prepara comando sql
    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDProvenienza = {1}", "Provenienza", IDProvenienza)
    'carica 
    Dim dr As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
    'struttura di ritorno
    Dim RetItem As New Provenienza
    'inizializza
    RetItem.SetDefault()
    'legge elemento
    If dr.Read Then
      RetItem.ID = dr.Item("IDProvenienza")
      RetItem.Codice = dr.Item("Codice").ToString
      RetItem.Descrizione = dr.Item("Descrizione").ToString
      'recupera il timestamp. è un campo timespan restituito come array di byte, pertanto è molto oneroso passare attraverso una property public
      'sarà la procedura di update a gestire il recupero del timestamp lato server, oltre che il controllo di chiave concorrente
      RetItem.TimeStamp = dr.Item("TimeStampCol")
    End If
    'chiude recordset
    dr.Close()
    'ritorna
    Return RetItem
  End Function

  ''' <summary>
  ''' Aggiunge una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub AddItem(ByRef Item As Provenienza)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspInsProvenienza", "@TimeStampCol", "@IDProvenienza")
    'prepara i parametri
    _SP.ParamNames = New String() {"@Codice", "@Descrizione", "@TimeStampCol", "@IDProvenienza"}
    _SP.ParamValues = New Object() {Item.Codice, Item.Descrizione, Nothing, -1}
    'esegue store procedure
    Call New MSSqlServer().ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.ID = _SP.IDFieldValue
    Item.TimeStamp = _SP.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' Aggiorna una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub UpdItem(ByRef Item As Provenienza)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspUpdProvenienza", "@TimeStampCol")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDProvenienza", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Item.TimeStamp}
    'esegue store procedure, passa classe attuale per aggiornamento TStamp
    Call New MSSqlServer().ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.TimeStamp = _SP.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' Elimina una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub DelItem(ByRef Item As Provenienza)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspDelProvenienza")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDProvenienza", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    'esegue store procedure
    Call New MSSqlServer().ExecStoredProcedure(_SP, _DBConn)
  End Sub

  ''' <summary>
  ''' Ritorna la lista degli oggetti in tabella filtrate da Filter e ordinati con Sort
  ''' </summary>
  ''' <param name="Fields">Elenco campi da estrarre di tipo Array di String ("Campo1,"Campo2",....). Se Nothing vengono estratti tutti i campi</param>
  ''' <param name="Filter">Espressione filtro (nella forma CreationDate > Dataexp AND ....). Se Nothing vengono estratti tutti gli elementi</param>
  ''' <param name="Sort">Espressione di ordinamento (Creationdate ASC, ....)</param>
  ''' <returns>DataTable dell'estrazione</returns>
  Public Function ItemList(Optional ByVal Fields As String() = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As DataTable
    'prepara comando sql
    Dim SQL As String = "SELECT {0} FROM {1}"
    'se non passati campi di selezione, sceglie tutto
    If (Fields Is Nothing) OrElse (Fields.Length = 0) Then
      SQL = String.Format(SQL, "*", "Provenienza")
    Else
      SQL = String.Format(SQL, String.Join(",", Fields), "Provenienza")
    End If
    'gestisce eventuale filtro e ordinamento
    If Not String.IsNullOrEmpty(Filter) Then
      SQL &= " WHERE " & Filter
    End If
    If Not String.IsNullOrEmpty(Sort) Then
      SQL &= " ORDER BY " & Sort
    End If
    'ritorna data table, sulla base di passati filter e sort
    Return New MSSqlServer().GetDataTable(SQL, _DBConn, "IDProvenienza", 360, Nothing)
  End Function

  ''' <summary>
  ''' Valori restituiti da CheckItem
  ''' </summary>
  Public Enum CheckItemResult
    OK
    CodiceNonUnivoco
    DescrizioneObbligatoria
  End Enum

  ''' <summary>
  ''' Verifica validità elemento
  ''' </summary>
  ''' <param name="Item">Elemento da verificare</param>
  ''' <returns></returns>
  Public Function CheckItem(ByRef Item As Provenienza) As CheckItemResult
    'controllo codice univoco
    If CheckUniqueItemCod(Item.Codice, Item.ID) = False Then Return CheckItemResult.CodiceNonUnivoco
    'controllo descrizione obbligatoria
    If String.IsNullOrEmpty(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria
    'ok
    Return CheckItemResult.OK
  End Function
#End Region

#Region "IDisposable Support"
  Private disposedValue As Boolean ' Per rilevare chiamate ridondanti
#End Region

End Class
