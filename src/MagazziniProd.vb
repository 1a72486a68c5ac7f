Imports Sydadex.Shared
Imports Sydadex.DB.SqlServer

''' <summary>
''' Classe di gestione Tabella Magazzini di Produzione
''' </summary>
Public Class MagazziniProd
  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Structures, Enumerations"
  ''' <summary>
  ''' Struttura per definizione singola unità
  ''' </summary>
  Public Structure MagazzinoProd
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
  ''' <param name="IDMagProd">ID unità da estrarre</param>
  ''' <returns></returns>
  Public Function GetItem(ByVal IDMagProd As Integer) As MagazzinoProd
    'prepara comando sql
    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewMagazzinoProduzione", "IDMagProd", IDMagProd)
    'carica 
    Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
    'struttura di ritorno
    Dim RetItem As New MagazzinoProd
    'inizializza
    RetItem.SetDefault()
    'legge elemento
    If dr.Read Then
      RetItem.ID = dr.Item("IDMagProd")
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
  Public Sub AddItem(ByRef Item As MagazzinoProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspInsMagProd", "@TimeStampCol", "@IDMagProd")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDPV", "@Codice", "@Descrizione", "@TimeStampCol", "@IDMagProd"}
    _SP.ParamValues = New Object() {Item.IDPV, Item.Codice, Item.Descrizione, Nothing, -1}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.ID = _SP.IDFieldValue
    Item.TimeStamp = _SP.TimeStampFieldValue
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "MagazziniProd AddItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Aggiorna una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub UpdItem(ByRef Item As MagazzinoProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspUpdMagProd", "@TimeStampCol")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDMagProd", "@IDPV", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.TimeStamp = _SP.TimeStampFieldValue
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "MagazziniProd UpdItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Elimina una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub DelItem(ByRef Item As MagazzinoProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspDelMagProd")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDMagProd", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "MagazziniProd DelItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Valori restituiti da CheckItem
  ''' </summary>
  Public Enum MagazzinoProd_CheckItemResult
    OK
    IDPVErrato
    DescrizioneObbligatoria
  End Enum

  ''' <summary>
  ''' Verifica validità elemento
  ''' </summary>
  ''' <param name="Item">Elemento da verificare</param>
  ''' <returns></returns>
  Public Function CheckItem(ByRef Item As MagazzinoProd) As MagazzinoProd_CheckItemResult
    'controllo attività obbligatoria
    If Item.IDPV = -1 Then Return MagazzinoProd_CheckItemResult.IDPVErrato
    'controllo descrizione obbligatoria
    If String.IsNullOrEmpty(Item.Descrizione) Then Return MagazzinoProd_CheckItemResult.DescrizioneObbligatoria
    'ok
    Return MagazzinoProd_CheckItemResult.OK
  End Function
#End Region

#Region "New"
  ''' <summary>
  ''' New
  ''' </summary>
  ''' <param name="DBParams">Parametri di connessione SqlServer</param>
  Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams,
               "MagazzinoProduzione",
               "viewMagazzinoProduzione",
               "IDMagProd",
               "Codice",
               New String() {"IDMagProd"})
  End Sub
#End Region

End Class
