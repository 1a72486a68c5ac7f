Imports Sydadex.Shared
Imports Sydadex.DB.SqlServer

''' <summary>
''' Classe di gestione Reparto Produzione
''' </summary>
Public Class RepartiProd
  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Structures, Enumerations"
  ''' <summary>
  ''' Struttura per definizione singola unità
  ''' </summary>
  Public Structure RepartoProd
    Public ID As Integer
    Public IDPV As Integer
    Public Codice As String
    Public Descrizione As String
    Public TimeStamp As Object
    Public Sub SetDefault()
      Me.ID = -1
      Me.IDPV = -1
      Me.Codice = String.Empty
      Me.Descrizione = String.Empty
      Me.TimeStamp = Nothing
    End Sub
  End Structure
#End Region

#Region "Public Properties"
#End Region

#Region "Public Functions"
  ''' <summary>
  ''' Restituisce l'unità individuata da ID
  ''' </summary>
  ''' <param name="IDRepProd">ID unità da estrarre</param>
  ''' <returns></returns>
  Public Function GetItem(ByVal IDRepProd As Integer) As RepartoProd
    'prepara comando sql
    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewRepartoProduzione", "IDRepProd", IDRepProd)
    'carica 
    Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
    'struttura di ritorno
    Dim RetItem As New RepartoProd
    'inizializza
    RetItem.SetDefault()
    'legge elemento
    If dr.Read Then
      RetItem.ID = dr.Item("IDRepProd")
      RetItem.IDPV = dr.Item("IDPV")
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
  Public Sub AddItem(ByRef Item As RepartoProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspInsRepProd", "@TimeStampCol", "@IDRepProd")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDPV", "@Codice", "@Descrizione", "@TimeStampCol", "@IDRepProd"}
    _SP.ParamValues = New Object() {Item.IDPV, Item.Codice, Item.Descrizione, Nothing, -1}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.ID = _SP.IDFieldValue
    Item.TimeStamp = _SP.TimeStampFieldValue
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "RepartiProd AddItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Aggiorna una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub UpdItem(ByRef Item As RepartoProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspUpdRepProd", "@TimeStampCol")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDRepProd", "@IDPV", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.TimeStamp = _SP.TimeStampFieldValue
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "RepartiProd UpdItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Elimina una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub DelItem(ByRef Item As RepartoProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspDelRepProd")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDRepProd", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "RepartiProd DelItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Valori restituiti da CheckItem
  ''' </summary>
  Public Enum CheckItemResult
    OK
    DescrizioneObbligatoria
  End Enum

  ''' <summary>
  ''' Verifica validità elemento
  ''' </summary>
  ''' <param name="Item">Elemento da verificare</param>
  ''' <returns></returns>
  Public Function CheckItem(ByRef Item As RepartoProd) As CheckItemResult
    'controllo descrizione obbligatoria
    If String.IsNullOrEmpty(Item.Descrizione) Then Return CheckItemResult.DescrizioneObbligatoria
    'ok
    Return CheckItemResult.OK
  End Function
#End Region

#Region "New"
  ''' <summary>
  ''' New
  ''' </summary>
  ''' <param name="DBParams">Parametri di connessione SqlServer</param>
  Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams,
               "RepartoProduzione",
               "viewRepartoProduzione",
               "IDRepProd",
               "Codice",
               New String() {"IDRepProd"})
  End Sub
#End Region

End Class
