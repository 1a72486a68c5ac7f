' Reads and inserts rows holding an Importo and a Nota for each pair of IDInfoCtrlIncasso and
' Aliquota, carried by InfoCtrlIncasso_AliquoteIVA. GetItem selects from the view by both values.
' AddItem writes through a stored procedure that returns only a new timestamp, because the caller
' supplies both key values.
Imports Sydadex.DB.SqlServer

Public Class InfoCtrlIncassi_AliquoteIVA
  Inherits AnagBase

#Region "Costanti"
  Private Const SQL_TIMEOUT As Integer = 360

  Private Const TABLE_MAIN_VIEW_NAME As String = "viewInfoCtrlIncasso_AliquotaIVA"

  Private Const COL_IDINFOCTRLINCASSO As String = "IDInfoCtrlIncasso"
  Private Const COL_ALIQUOTA As String = "Aliquota"
  Private Const COL_IMPORTO As String = "Importo"
  Private Const COL_NOTA As String = "Nota"
  Private Const COL_TIMESTAMP As String = "TimeStampCol"

  Private Const PARAM_IDINFOCTRLINCASSO As String = "@IDInfoCtrlIncasso"
  Private Const PARAM_ALIQUOTA As String = "@Aliquota"
  Private Const PARAM_IMPORTO As String = "@Importo"
  Private Const PARAM_NOTA As String = "@Nota"
  Private Const PARAM_TIMESTAMP As String = "@TimeStampCol"
#End Region

#Region "Strutture dati"
  ''' <summary>
  ''' An IDInfoCtrlIncasso of -1 after SetDefault is what GetItem leaves when no row matches.
  ''' </summary>
  Public Structure InfoCtrlIncasso_AliquoteIVA
    Public Sub SetDefault()
      IDInfoCtrlIncasso = -1
      Aliquota = 0
      Importo = 0
      Nota = String.Empty
      TimeStamp = Nothing
    End Sub

    Public IDInfoCtrlIncasso As Int64
    Public Aliquota As Decimal
    Public Importo As Decimal
    Public Nota As String
    Public TimeStamp As Object
  End Structure
#End Region

  Public Function GetItem(ByVal IDInfoCtrlIncasso As Int64, ByVal Aliquota As Decimal) As InfoCtrlIncasso_AliquoteIVA
    Dim SQL As String
    Dim Reader As SqlClient.SqlDataReader
    Dim Item As InfoCtrlIncasso_AliquoteIVA

    ' Aliquota is formatted with the invariant culture so that the decimal separator is a dot.
    ' Under an Italian culture, 22.5 would otherwise print as 22,5, and the comma would break the
    ' WHERE clause.
    SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}",
                        TABLE_MAIN_VIEW_NAME, COL_IDINFOCTRLINCASSO, IDInfoCtrlIncasso, COL_ALIQUOTA, Aliquota.ToString(Globalization.CultureInfo.InvariantCulture))
    Reader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, SQL_TIMEOUT)
    Item = New InfoCtrlIncasso_AliquoteIVA
    Item.SetDefault()
    If Reader.Read Then
      Item.IDInfoCtrlIncasso = CLng(Reader.Item(COL_IDINFOCTRLINCASSO))
      Item.Aliquota = CDec(Reader.Item(COL_ALIQUOTA))
      Item.Importo = CDec(Reader.Item(COL_IMPORTO))
      Item.Nota = Reader.Item(COL_NOTA).ToString.Trim
      Item.TimeStamp = Reader.Item(COL_TIMESTAMP)
    End If
    Reader.Close()

    Return Item
  End Function

  Public Sub AddItem(ByRef Item As InfoCtrlIncasso_AliquoteIVA)
    Dim SP As MSSqlServer.SqlDBStoredProc

    ' No ID parameter is named because the key comes from the caller, and only the timestamp is
    ' read back. An IDInfoCtrlIncasso left at its SetDefault value is sent as -1.
    SP = New MSSqlServer.SqlDBStoredProc("uspInsInfoCtrlIncasso_AliquotaIVA", PARAM_TIMESTAMP, Nothing)
    SP.ParamNames = {PARAM_IDINFOCTRLINCASSO, PARAM_ALIQUOTA, PARAM_IMPORTO, PARAM_NOTA, PARAM_TIMESTAMP}
    SP.ParamValues = {Item.IDInfoCtrlIncasso, Item.Aliquota, Item.Importo, Item.Nota, Nothing}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "InfoCtrlIncasso_AliquotaIVA", "viewInfoCtrlIncasso_AliquotaIVA",
               New String() {COL_IDINFOCTRLINCASSO, COL_ALIQUOTA})
  End Sub
End Class
