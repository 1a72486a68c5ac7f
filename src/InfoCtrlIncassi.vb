' Loads and saves InfoCtrlIncasso records, which have an Int64 key and are also looked up by the
' combination of IDPV, IDRegCassa and Data. Reads go to the viewInfoCtrlIncasso view, while
' inserts and updates go through stored procedures that return the new ID and TimeStamp into the
' caller's structure. The overload of GetItem that takes the three values first asks GetItemID for
' the numeric key and then calls the overload that takes the key. Each statement runs on a new
' MSSqlServer instance over _DBConn. UpdLogModifiche rewrites only the log column with a plain
' UPDATE, outside the timestamp round trip.
Imports Sydadex.DB.SqlServer

Public Class InfoCtrlIncassi
  Inherits AnagBaseItemWithInt64ID

#Region "Costanti"
  Private Const SQL_TIMEOUT As Integer = 360

  Private Const TABLE_NAME As String = "InfoCtrlIncasso"
  Private Const TABLE_MAIN_VIEW_NAME As String = "viewInfoCtrlIncasso"

  Private Const COL_ID As String = "IDInfoCtrlIncasso"
  Private Const COL_IDPV As String = "IDPV"
  Private Const COL_IDREGCASSA As String = "IDRegCassa"
  Private Const COL_DATA As String = "Data"
  Private Const COL_CORRISPETTIVO As String = "Corrispettivo"
  Private Const COL_SALDOCASSAINIZIALE As String = "SaldoCassaIniziale"
  Private Const COL_VERSAMENTIBANCA As String = "VersamentiBanca"
  Private Const COL_USCITECASSA As String = "UsciteCassa"
  Private Const COL_INFOVERIFICATE As String = "FLInfoVerificate"
  Private Const COL_LOGMODIFICHE As String = "LogModifiche"
  Private Const COL_NOTA As String = "Nota"
  Private Const COL_TIMESTAMP As String = "TimeStampCol"

  Private Const PARAM_ID As String = "@IDInfoCtrlIncasso"
  Private Const PARAM_IDPV As String = "@IDPV"
  Private Const PARAM_IDREGCASSA As String = "@IDRegCassa"
  Private Const PARAM_DATA As String = "@Data"
  Private Const PARAM_CORRISPETTIVO As String = "@Corrispettivo"
  Private Const PARAM_SALDOCASSAINIZIALE As String = "@SaldoCassaIniziale"
  Private Const PARAM_VERSAMENTIBANCA As String = "@VersamentiBanca"
  Private Const PARAM_USCITECASSA As String = "@UsciteCassa"
  Private Const PARAM_INFOVERIFICATE As String = "@FLInfoVerificatate"
  Private Const PARAM_LOGMODIFICHE As String = "@LogModifiche"
  Private Const PARAM_NOTA As String = "@Nota"
  Private Const PARAM_TIMESTAMP As String = "@TimeStampCol"
  Private Const PARAM_ORIGINAL_TIMESTAMP As String = "@OriginalTimeStampCol"
#End Region

#Region "Strutture dati"
  ''' <summary>
  ''' SetDefault fills every field, including a fixed placeholder date and zero amounts, so a record
  ''' that GetItem cannot find comes back with these values.
  ''' </summary>
  Public Structure InfoCtrlIncasso
    Public Sub SetDefault()
      ID = -1
      IDPV = -1
      IDRegCassa = -1
      Data = #1/1/1900#
      Corrispettivo = 0
      SaldoCassaIniziale = 0
      VersamentiBanca = 0
      UsciteCassa = 0
      InfoVerificate = False
      LogModifiche = String.Empty
      Nota = String.Empty
      TimeStamp = Nothing
    End Sub

    Public ID As Int64

    Public IDPV As Integer
    Public IDRegCassa As Integer
    Public Data As Date
    Public Corrispettivo As Decimal
    Public SaldoCassaIniziale As Decimal
    Public VersamentiBanca As Decimal
    Public UsciteCassa As Decimal
    Public InfoVerificate As Boolean
    Public LogModifiche As String
    Public Nota As String
    Public TimeStamp As Object
  End Structure
#End Region

  Public Function GetItemID(ByVal IDPV As Integer, ByVal IDRegCassa As Integer, ByVal Data As Date) As Int64
    Dim ItemID As Object

    ' The date is written as yyyyMMdd, a form SQL Server reads the same way under any language
    ' setting. Any time part of Data is left out of the filter.
    ItemID =
      New MSSqlServer().ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5} AND {6} = '{7:yyyyMMdd}'",
                                                    COL_ID, TABLE_NAME, COL_IDPV, IDPV, COL_IDREGCASSA, IDRegCassa, COL_DATA, Data),
                                      _DBConn)
    ' When no row matches, the helper returns Nothing and the method returns -1.
    If Not ItemID Is Nothing Then
      Return CLng(ItemID)
    Else
      Return -1
    End If
  End Function

  Public Function GetItem(ByVal IDPV As Integer, ByVal IDRegCassa As Integer, ByVal Data As Date) As InfoCtrlIncasso
    Dim item As InfoCtrlIncasso

    item = New InfoCtrlIncasso

    item.SetDefault()
    ' The ID is resolved first, and the full read runs only for a positive ID. Otherwise the
    ' defaulted item is returned with whatever ID came back, which is normally -1, or 0 if such a
    ' key exists.
    item.ID = GetItemID(IDPV, IDRegCassa, Data)
    If item.ID > 0 Then item = GetItem(item.ID)

    Return item
  End Function

  Public Function GetItem(ByVal IDInfoCtrlIncasso As Int64) As InfoCtrlIncasso
    Dim Reader As SqlClient.SqlDataReader
    Dim Item As InfoCtrlIncasso

    ' Reads come from the view rather than the table, so the view must expose every column mapped
    ' below, or the by-name lookups fail.
    Reader =
      New MSSqlServer().ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                                    TABLE_MAIN_VIEW_NAME, COL_ID, IDInfoCtrlIncasso),
                                        _DBConn, CommandBehavior.SingleResult, SQL_TIMEOUT)
    Item = New InfoCtrlIncasso
    Item.SetDefault()
    If Reader.Read Then
      Item.ID = CLng(Reader.Item(COL_ID))
      Item.IDPV = CInt(Reader.Item(COL_IDPV))
      Item.IDRegCassa = CInt(Reader.Item(COL_IDREGCASSA))
      Item.Data = CDate(Reader.Item(COL_DATA))
      Item.Corrispettivo = CDec(Reader.Item(COL_CORRISPETTIVO))
      Item.SaldoCassaIniziale = CDec(Reader.Item(COL_SALDOCASSAINIZIALE))
      Item.VersamentiBanca = CDec(Reader.Item(COL_VERSAMENTIBANCA))
      Item.UsciteCassa = CDec(Reader.Item(COL_USCITECASSA))
      ' The flag column is converted with CBool on read, and on writes it goes out as 1 or 0.
      Item.InfoVerificate = CBool(Reader.Item(COL_INFOVERIFICATE))
      Item.LogModifiche = Reader.Item(COL_LOGMODIFICHE).ToString
      ' Nota is trimmed on read, while LogModifiche is kept as stored.
      Item.Nota = Reader.Item(COL_NOTA).ToString.Trim
      Item.TimeStamp = Reader.Item(COL_TIMESTAMP)
    End If
    Reader.Close()

    Return Item
  End Function

  Public Sub AddItem(ByRef Item As InfoCtrlIncasso)
    Dim SP As MSSqlServer.SqlDBStoredProc

    SP = New MSSqlServer.SqlDBStoredProc("uspInsInfoCtrlIncasso", PARAM_TIMESTAMP, PARAM_ID)
    SP.ParamNames = {PARAM_IDPV, PARAM_IDREGCASSA, PARAM_DATA, PARAM_CORRISPETTIVO, PARAM_SALDOCASSAINIZIALE, _
                     PARAM_VERSAMENTIBANCA, PARAM_USCITECASSA, PARAM_INFOVERIFICATE, PARAM_LOGMODIFICHE, _
                     PARAM_NOTA, PARAM_TIMESTAMP, PARAM_ID}
    ' InfoVerificate is sent as the integer 1 or 0. @IDInfoCtrlIncasso goes in as -1, and the
    ' value it returns becomes Item.ID.
    SP.ParamValues = {Item.IDPV, Item.IDRegCassa, Item.Data, Item.Corrispettivo, Item.SaldoCassaIniziale, _
                      Item.VersamentiBanca, Item.UsciteCassa, If(Item.InfoVerificate, 1, 0), Item.LogModifiche, _
                      Item.Nota, Nothing, -1}
    Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.ID = SP.IDFieldValue
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub UpdItem(ByRef Item As InfoCtrlIncasso)
    Dim SP As MSSqlServer.SqlDBStoredProc

    SP = New MSSqlServer.SqlDBStoredProc("uspUpdInfoCtrlIncasso", PARAM_TIMESTAMP, Nothing)
    SP.ParamNames = {PARAM_ID, PARAM_IDPV, PARAM_IDREGCASSA, PARAM_DATA, PARAM_CORRISPETTIVO, PARAM_SALDOCASSAINIZIALE, _
                     PARAM_VERSAMENTIBANCA, PARAM_USCITECASSA, PARAM_INFOVERIFICATE, PARAM_LOGMODIFICHE, PARAM_NOTA, _
                     PARAM_ORIGINAL_TIMESTAMP, PARAM_TIMESTAMP}
    ' The held TimeStamp goes in as the original value, and the value read back replaces it, so a
    ' further UpdItem sends the latest one.
    SP.ParamValues = {Item.ID, Item.IDPV, Item.IDRegCassa, Item.Data, Item.Corrispettivo, Item.SaldoCassaIniziale, _
                      Item.VersamentiBanca, Item.UsciteCassa, If(Item.InfoVerificate, 1, 0), Item.LogModifiche, Item.Nota, _
                      Item.TimeStamp, Nothing}
    Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub UpdLogModifiche(ByVal IDInfoCtrlIncasso As Int64, ByVal LogModifiche As String)
    ' A Nothing log is written as an empty string, and single quotes are doubled for the SQL
    ' literal. This statement uses a 30 second timeout instead of SQL_TIMEOUT and neither sends
    ' nor reads a timestamp, so no structure held by the caller is updated.
    Call New MSSqlServer().ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = '{2}' WHERE {3} = {4}",
                                                         TABLE_NAME, COL_LOGMODIFICHE, If(LogModifiche, String.Empty).Replace("'", "''"), COL_ID, IDInfoCtrlIncasso),
                                           _DBConn, 30)
  End Sub

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    ' The table and view names repeat TABLE_NAME and TABLE_MAIN_VIEW_NAME as literals, so renaming
    ' either one means changing both places.
    MyBase.New(DBParams, "InfoCtrlIncasso", "viewInfoCtrlIncasso",
               String.Empty, _
               New String() {COL_IDREGCASSA, COL_DATA})
  End Sub
End Class
