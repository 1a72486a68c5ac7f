Imports Sydadex.Shared
Imports Sydadex.DB.SqlServer

''' <summary>
''' Classe di gestione OperatoreProduzione
''' </summary>
Public Class OperatoriProd
  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Structures, Enumerations"
  ''' <summary>
  ''' Struttura per definizione singola unità
  ''' </summary>
  Public Structure OperatoreProd
    Public ID As Integer
    Public IDPV As Integer
    Public Codice As String
    Public Descrizione As String
    Public CostoOrario As Decimal
    Public Attivo As Boolean
    Public TimeStamp As Object
    Public Sub SetDefault()
      Me.ID = -1
      Me.IDPV = -1
      Me.Codice = String.Empty
      Me.Descrizione = String.Empty
      Me.CostoOrario = 0D
      Me.Attivo = True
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
  ''' <param name="IDOperatoreProd">ID unità da estrarre</param>
  ''' <returns></returns>
  Public Function GetItem(ByVal IDOperatoreProd As Integer) As OperatoreProd
    'prepara comando sql
    Dim SQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewOperatoreProduzione", "IDOperatoreProd", IDOperatoreProd)
    'carica 
    Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
    'struttura di ritorno
    Dim RetItem As New OperatoreProd
    'inizializza
    RetItem.SetDefault()
    'legge elemento
    Try
      If dr.Read Then
        RetItem.ID = dr.Item("IDOperatoreProd")
        RetItem.IDPV = dr.Item("IDPV")
        RetItem.Codice = dr.Item("Codice").ToString
        RetItem.Descrizione = dr.Item("Descrizione").ToString
        RetItem.CostoOrario = CDec(dr.Item("CostoOrario"))
        RetItem.Attivo = CBool(dr.Item("FLAttivo"))
        'recupera il timestamp. è un campo timespan restituito come array di byte, pertanto è molto oneroso passare attraverso una property public
        'sarà la procedura di update a gestire il recupero del timestamp lato server, oltre che il controllo di chiave concorrente
        RetItem.TimeStamp = dr.Item("TimeStampCol")
      End If
    Finally
      'chiude recordset
      dr.Close()
    End Try
    'ritorna
    Return RetItem
  End Function

  ''' <summary>
  ''' Aggiunge una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub AddItem(ByRef Item As OperatoreProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspInsOperatoreProd", "@TimeStampCol", "@IDOperatoreProd")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDPV", "@Codice", "@Descrizione", "@CostoOrario", "FLAttivo", "@TimeStampCol", "@IDOperatoreProd"}
    _SP.ParamValues = New Object() {Item.IDPV, Item.Codice, Item.Descrizione, Item.CostoOrario, Item.Attivo, Nothing, -1}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.ID = _SP.IDFieldValue
    Item.TimeStamp = _SP.TimeStampFieldValue
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "OperatoriProd AddItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Aggiorna una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub UpdItem(ByRef Item As OperatoreProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspUpdOperatoreProd", "@TimeStampCol")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDOperatoreProd", "@IDPV", "@Codice", "@Descrizione", "@CostoOrario", "FLAttivo", "@OriginalTimeStampCol", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, Item.CostoOrario, Item.Attivo, Item.TimeStamp, Nothing}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'valorizza risultato
    Item.TimeStamp = _SP.TimeStampFieldValue
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "OperatoriProd UpdItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Elimina una unità
  ''' </summary>
  ''' <param name="Item">Struttura Unità</param>
  Public Sub DelItem(ByRef Item As OperatoreProd)
    'parametri
    Dim _SP As New MSSqlServer.SqlDBStoredProc("uspDelOperatoreProd")
    'prepara i parametri
    _SP.ParamNames = New String() {"@IDOperatoreProd", "@TimeStampCol"}
    _SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    'esegue store procedure
    _MSSqlServer.ExecStoredProcedure(_SP, _DBConn)
    'log
    Log.WriteSPLog(Log.LevelType.Debug, Log.LoggerType.All, "OperatoriProd DelItem", _SP.ParamNames, _SP.ParamValues)
  End Sub

  ''' <summary>
  ''' Valori restituiti da CheckItem
  ''' </summary>
  Public Enum OperatoreProd_CheckItemResult
    OK
    IDPVErrato
    DescrizioneObbligatoria
  End Enum

  ''' <summary>
  ''' Verifica validità elemento
  ''' </summary>
  ''' <param name="Item">Elemento da verificare</param>
  ''' <returns></returns>
  Public Function CheckItem(ByRef Item As OperatoreProd) As OperatoreProd_CheckItemResult
    'controllo attività obbligatoria
    If Item.IDPV = -1 Then Return OperatoreProd_CheckItemResult.IDPVErrato
    'controllo descrizione obbligatoria
    If String.IsNullOrEmpty(Item.Descrizione) Then Return OperatoreProd_CheckItemResult.DescrizioneObbligatoria
    'ok
    Return OperatoreProd_CheckItemResult.OK
  End Function
#End Region

#Region "New"
  ''' <summary>
  ''' New
  ''' </summary>
  ''' <param name="DBParams">Parametri di connessione SqlServer</param>
  Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams,
               "OperatoreProduzione",
               "viewOperatoreProduzione",
               "IDOperatoreProd",
               "Codice",
               New String() {"IDOperatoreProd"})
  End Sub
#End Region

End Class
