' Reads, inserts, updates and deletes rows of the ClusterPrezzi table, each row carried by the
' ClusterPrezzo structure. GetItem builds a SELECT and maps the row onto a defaulted structure.
' AddItem, UpdItem and DelItem go through stored procedures, and AddItem and UpdItem copy the
' returned ID and TimeStamp back into the caller's variable. The TimeStamp read by GetItem or
' returned by AddItem or UpdItem is the value that UpdItem and DelItem send next, so the structure
' from the latest of these calls carries the value to send. GetItemID picks one row without a key:
' either the only row or one flagged as default.
Imports Sydadex.DB.SqlServer

Public Class ClusterPrezzi
  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Costanti"
  Private Const SQL_TIMEOUT As Integer = 360

  Private Const TABLE_NAME As String = "ClusterPrezzi"

  Private Const COL_ID As String = "IDClusterPrezzi"
  Private Const COL_CODICE As String = "Codice"
  Private Const COL_DESCRIZIONE As String = "Descrizione"
  Private Const COL_DEFAULT As String = "FLDefault"
  Private Const COL_TIMESTAMP As String = "TimeStampCol"

  Private Const PARAM_ID As String = "@IDClusterPrezzi"
  Private Const PARAM_CODICE As String = "@Codice"
  Private Const PARAM_DESCRIZIONE As String = "@Descrizione"
  Private Const PARAM_TIMESTAMP As String = "@TimeStampCol"
  Private Const PARAM_ORIGINAL_TIMESTAMP As String = "@OriginalTimeStampCol"
#End Region

#Region "Strutture dati"
  ''' <summary>
  ''' This is a value type, so only the ByRef parameters of AddItem and UpdItem let ID and TimeStamp
  ''' reach the caller's copy. The ID of -1 from SetDefault is what GetItem leaves when no row
  ''' matches.
  ''' </summary>
  Public Structure ClusterPrezzo
    Public Sub SetDefault()
      ID = -1
      Codice = String.Empty
      Descrizione = String.Empty
      TimeStamp = Nothing
    End Sub

    Public ID As Integer
    Public Codice As String
    Public Descrizione As String
    Public TimeStamp As Object
  End Structure
#End Region

  Public Function GetItem(ByVal IDClusterPrezzi As Integer) As ClusterPrezzo
    Dim SQL As String
    Dim Reader As SqlClient.SqlDataReader
    Dim Item As ClusterPrezzo

    SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                        TABLE_NAME, COL_ID, IDClusterPrezzi)
    ' When no row matches, Read returns False and the SetDefault values are returned, so a missing
    ' row shows up as ID = -1.
    Reader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, SQL_TIMEOUT)
    Item = New ClusterPrezzo
    Item.SetDefault()
    If Reader.Read Then
      Item.ID = CInt(Reader.Item(COL_ID))
      Item.Codice = Reader.Item(COL_CODICE).ToString
      Item.Descrizione = Reader.Item(COL_DESCRIZIONE).ToString
      Item.TimeStamp = Reader.Item(COL_TIMESTAMP)
    End If
    Reader.Close()

    Return Item
  End Function

  Public Sub AddItem(ByRef Item As ClusterPrezzo)
    Dim SP As MSSqlServer.SqlDBStoredProc

    ' The second and third constructor arguments name the parameters read back afterwards as
    ' TimeStampFieldValue and IDFieldValue. @IDClusterPrezzi goes in as -1 and comes back as the
    ' new key.
    SP = New MSSqlServer.SqlDBStoredProc("uspInsClusterPrezzi", PARAM_TIMESTAMP, PARAM_ID)
    SP.ParamNames = {PARAM_CODICE, PARAM_DESCRIZIONE, PARAM_TIMESTAMP, PARAM_ID}
    SP.ParamValues = {Item.Codice, Item.Descrizione, Nothing, -1}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.ID = CInt(SP.IDFieldValue)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub UpdItem(ByRef Item As ClusterPrezzo)
    Dim SP As MSSqlServer.SqlDBStoredProc

    ' Only the timestamp parameter is read back here, and the TimeStamp the caller holds goes in
    ' as the original value.
    SP = New MSSqlServer.SqlDBStoredProc("uspUpdClusterPrezzi", PARAM_TIMESTAMP, Nothing)
    SP.ParamNames = {PARAM_ID, PARAM_CODICE, PARAM_DESCRIZIONE, PARAM_ORIGINAL_TIMESTAMP, PARAM_TIMESTAMP}
    SP.ParamValues = {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub DelItem(ByRef Item As ClusterPrezzo)
    Dim SP As MSSqlServer.SqlDBStoredProc

    SP = New MSSqlServer.SqlDBStoredProc("uspDelClusterPrezzi", Nothing, Nothing)
    SP.ParamNames = {PARAM_ID, PARAM_TIMESTAMP}
    SP.ParamValues = {Item.ID, Item.TimeStamp}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
  End Sub

  Public Function GetItemID() As Integer
    Dim SQL As String
    Dim ItemID As Object

    ' With exactly one row, the FLDefault filter is skipped, so that row's ID is returned even if
    ' its flag is 0. With three rows and none flagged, the query finds nothing, and -1 is returned
    ' when the helper gives back Nothing.
    SQL = If(Count().Equals(1),
             String.Format("SELECT {0} FROM {1}",
                           COL_ID, TABLE_NAME),
             String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = 1",
                           COL_ID, TABLE_NAME, COL_DEFAULT))
    ItemID = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
    If Not ItemID Is Nothing Then
      Return CInt(ItemID)
    Else
      Return -1
    End If
  End Function

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, TABLE_NAME, TABLE_NAME, COL_ID, COL_CODICE, New String() {COL_ID})
  End Sub
End Class
