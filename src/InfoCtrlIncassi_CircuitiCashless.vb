' Reads and inserts the Importo stored for each pair of IDInfoCtrlIncasso and IDCircuitoCassless,
' carried by InfoCtrlIncasso_CircuitiCashless. GetItem reads from a view that also supplies
' DescrCircuitoCashless, which AddItem never sends. AddItem goes through a stored procedure that
' returns only the new timestamp, because the caller supplies both keys.
Imports Sydadex.DB.SqlServer

Public Class InfoCtrlIncassi_CircuitiCashless
  Inherits AnagBase

#Region "Costanti"
  Private Const SQL_TIMEOUT As Integer = 360

  Private Const TABLE_MAIN_VIEW_NAME As String = "viewInfoCtrlIncasso_CricuitoCashless"

  Private Const COL_IDINFOCTRLINCASSO As String = "IDInfoCtrlIncasso"
  Private Const COL_IDCIRCUITOCASHLESS As String = "IDCircuitoCassless"
  Private Const COL_IMPORTO As String = "Importo"
  Private Const COL_TIMESTAMP As String = "TimeStampCol"
  ''' <summary>
  ''' This column is read only from the view and has no matching parameter.
  ''' </summary>
  Private Const COL_DESCRCIRCUITOCASHLESS As String = "DescrCircuitoCashless"

  Private Const PARAM_IDINFOCTRLINCASSO As String = "@IDInfoCtrlIncasso"
  Private Const PARAM_IDCIRCUITOCASHLESS As String = "@IDCircuitoCassless"
  Private Const PARAM_IMPORTO As String = "@Importo"
  Private Const PARAM_NOTA As String = "@Nota"
  Private Const PARAM_TIMESTAMP As String = "@TimeStampCol"
#End Region

#Region "Strutture dati"
  ''' <summary>
  ''' DescrCircuitoCashless is filled only by GetItem. On insert, it is ignored.
  ''' </summary>
  Public Structure InfoCtrlIncasso_CircuitiCashless
    Public Sub SetDefault()
      IDInfoCtrlIncasso = -1
      IDCircuitoCassless = -1
      Importo = 0
      Nota = String.Empty
      TimeStamp = Nothing
      DescrCircuitoCashless = String.Empty
    End Sub

    Public IDInfoCtrlIncasso As Int64
    Public IDCircuitoCassless As Integer

    Public Importo As Decimal
    Public Nota As String
    Public TimeStamp As Object

    Public DescrCircuitoCashless As String
  End Structure
#End Region

  Public Function GetItem(ByVal IDInfoCtrlIncasso As Int64, ByVal IDCircuitoCashless As Integer) As InfoCtrlIncasso_CircuitiCashless
    Dim SQL As String
    Dim Reader As SqlClient.SqlDataReader
    Dim Item As InfoCtrlIncasso_CircuitiCashless

    SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}",
                        TABLE_MAIN_VIEW_NAME, COL_IDINFOCTRLINCASSO, IDInfoCtrlIncasso, COL_IDCIRCUITOCASHLESS, IDCircuitoCashless)
    Reader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, SQL_TIMEOUT)
    Item = New InfoCtrlIncasso_CircuitiCashless
    Item.SetDefault()
    ' When nothing matches, both keys stay at -1. Nota is not read here, so a loaded item keeps
    ' the empty Nota from SetDefault.
    If Reader.Read Then
      Item.IDInfoCtrlIncasso = CLng(Reader.Item(COL_IDINFOCTRLINCASSO))
      Item.IDCircuitoCassless = CInt(Reader.Item(COL_IDCIRCUITOCASHLESS))
      Item.Importo = CDec(Reader.Item(COL_IMPORTO))
      Item.TimeStamp = Reader.Item(COL_TIMESTAMP)
      Item.DescrCircuitoCashless = Reader.Item(COL_DESCRCIRCUITOCASHLESS).ToString

    End If
    Reader.Close()

    Return Item
  End Function

  Public Sub AddItem(ByRef Item As InfoCtrlIncasso_CircuitiCashless)
    Dim SP As MSSqlServer.SqlDBStoredProc

    ' Both keys come from the caller, so no ID parameter is named and only the timestamp is read
    ' back into Item.
    SP = New MSSqlServer.SqlDBStoredProc("uspInsInfoCtrlIncasso_CricuitoCashless", PARAM_TIMESTAMP, Nothing)
    SP.ParamNames = {PARAM_IDINFOCTRLINCASSO, PARAM_IDCIRCUITOCASHLESS, PARAM_IMPORTO, PARAM_NOTA, PARAM_TIMESTAMP}
    SP.ParamValues = {Item.IDInfoCtrlIncasso, Item.IDCircuitoCassless, Item.Importo, Item.Nota, Nothing}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "InfoCtrlIncasso_CricuitoCashless", "viewInfoCtrlIncasso_CricuitoCashless",
               New String() {COL_IDINFOCTRLINCASSO, COL_IDCIRCUITOCASHLESS})
  End Sub
End Class
