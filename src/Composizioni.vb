' Manages Composizione rows keyed by an integer ID and a text Codice. Reads use a plain SELECT,
' while inserts, updates and deletes go through stored procedures whose new ID and TimeStamp are
' copied back into the caller's structure. GetItemID resolves a code to its ID and, when MakeItem
' is True, creates the missing row through AddItem, so one call can turn any non-empty code into a
' usable ID. CheckItem validates a structure without writing it; AddItem and UpdItem perform no
' checks of their own.
Option Explicit On
Option Strict On

Imports Sydadex.DB.SqlServer

Public Class Composizioni
  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Costanti"
  Private Const SQL_TIMEOUT As Integer = 360

  Private Const TABLE_NAME As String = "Composizione"

  Private Const COL_ID As String = "IDComposizione"
  Private Const COL_CODICE As String = "Codice"
  Private Const COL_DESCRIZIONE As String = "Descrizione"
  Private Const COL_TIMESTAMP As String = "TimeStampCol"

  Private Const PARAM_ID As String = "@IDComposizione"
  Private Const PARAM_CODICE As String = "@Codice"
  Private Const PARAM_DESCRIZIONE As String = "@Descrizione"
  Private Const PARAM_TIMESTAMP As String = "@TimeStampCol"
  Private Const PARAM_ORIGINAL_TIMESTAMP As String = "@OriginalTimeStampCol"
#End Region

#Region "Strutture dati"
  Public Structure Composizione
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

  ''' <summary>
  ''' CheckItem reports just one of these per call, following the order in which its checks run.
  ''' </summary>
  Public Enum CheckItemResult
    OK = 0
    CodiceNonUnivoco = 1
    DescrizioneObbligatoria = 2
  End Enum
#End Region

#Region "Metodi"
  Public Function GetItemID(ByVal Codice As String, ByVal MakeItem As Boolean) As Integer
    Dim SQL As String
    Dim ItemID As Object

    ' A null or empty code returns -1 without querying, even when MakeItem is True.
    If String.IsNullOrEmpty(Codice) Then
      Return -1
    Else
      ' The code is trimmed and single quotes are doubled so that it can sit inside the SQL string
      ' literal.
      SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'",
                          COL_ID, TABLE_NAME, COL_CODICE, Codice.Trim.Replace("'", "''"))
      ItemID = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
      ' Both a missing row and a NULL ID map to -1, which is also the value returned when MakeItem
      ' is False.
      Dim IDComposizione As Integer = If(ItemID Is Nothing OrElse IsDBNull(ItemID), -1, CInt(ItemID))
      If IDComposizione = -1 Then
        If MakeItem Then
          Dim Composizione As New Composizione
          Composizione.SetDefault()
          ' If Codice is " A1 ", the row is looked up and stored as "A1", but the description uses
          ' the untrimmed value and becomes "Composizione  A1 ".
          Composizione.Codice = Codice.Trim
          Composizione.Descrizione = "Composizione " + Codice
          ' AddItem writes the new key back into Composizione through its ByRef parameter, which
          ' is how the ID is known on the next line.
          AddItem(Composizione)
          IDComposizione = Composizione.ID
        End If
      End If
      Return IDComposizione
    End If
  End Function

  Public Function GetItem(ByVal IDComposizione As Integer) As Composizione
    Dim SQL As String
    Dim Reader As SqlClient.SqlDataReader
    Dim Item As Composizione

    SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                        TABLE_NAME, COL_ID, IDComposizione)
    Reader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, SQL_TIMEOUT)
    Item = New Composizione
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

  Public Sub AddItem(ByRef Item As Composizione)
    Dim SP As MSSqlServer.SqlDBStoredProc

    SP = New MSSqlServer.SqlDBStoredProc("uspInsComposizione", PARAM_TIMESTAMP, PARAM_ID)
    SP.ParamNames = New String() {PARAM_CODICE, PARAM_DESCRIZIONE, PARAM_TIMESTAMP, PARAM_ID}
    SP.ParamValues = New Object() {Item.Codice, Item.Descrizione, Nothing, -1}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.ID = CInt(SP.IDFieldValue)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub UpdItem(ByRef Item As Composizione)
    Dim SP As MSSqlServer.SqlDBStoredProc

    SP = New MSSqlServer.SqlDBStoredProc("uspUpdComposizione", PARAM_TIMESTAMP, Nothing)
    SP.ParamNames = New String() {PARAM_ID, PARAM_CODICE, PARAM_DESCRIZIONE, PARAM_ORIGINAL_TIMESTAMP, PARAM_TIMESTAMP}
    ' Item.TimeStamp is sent both as the original value and as the starting value of
    ' @TimeStampCol, and only the value returned in @TimeStampCol is kept afterwards.
    SP.ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Item.TimeStamp}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
    Item.TimeStamp = SP.TimeStampFieldValue
  End Sub

  Public Sub DelItem(ByRef Item As Composizione)
    Dim SP As MSSqlServer.SqlDBStoredProc

    SP = New MSSqlServer.SqlDBStoredProc("uspDelComposizione", Nothing, Nothing)
    SP.ParamNames = New String() {PARAM_ID, PARAM_TIMESTAMP}
    SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}
    Call _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, SQL_TIMEOUT)
  End Sub

  Public Function CheckItem(ByRef Item As Composizione) As CheckItemResult
    ' Uniqueness is tested first, so an item with both a duplicate code and an empty description
    ' reports CodiceNonUnivoco. A description of only spaces passes, because IsNullOrEmpty does
    ' not treat whitespace as empty.
    If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
      Return CheckItemResult.CodiceNonUnivoco
    ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
      Return CheckItemResult.DescrizioneObbligatoria
    Else
      Return CheckItemResult.OK
    End If
  End Function

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, TABLE_NAME, TABLE_NAME, COL_ID, COL_CODICE, New String() {COL_ID})
  End Sub
#End Region

End Class
