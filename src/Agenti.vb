' Maps agent records between the database and the Agente structure: GetItem reads one row of
' viewAgente, AddItem, UpdItem and DelItem run stored procedures, and CheckItem validates an item
' before it is saved. AddItem and UpdItem write the new ID and row timestamp back into the
' caller's structure through ByRef. UpdItem and DelItem send that timestamp, so an item should
' come from GetItem or an earlier save before it is changed or deleted. The constructor hands the
' entity name, view, key column and code column to the base class.
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class Agenti

  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Constants"

  Private Const EntityName As String = "Agente"

#End Region

#Region "AgentiStruct"

  Public Structure Agente

    Public ID As Integer
    Public Codice As String
    Public Descrizione As String
    Public Nota As String
    Public TimeStamp As Object

    ''' <summary>
    ''' ID -1 marks an item that is not yet saved or was not found; a structure declared without
    ''' this call has ID 0 and Nothing strings instead.
    ''' </summary>
    Sub SetDefault()
      ID = -1
      Codice = String.Empty
      Descrizione = String.Empty
      Nota = String.Empty
      TimeStamp = Nothing
      NumArt = 0
      NumCliFatt = 0
    End Sub

    Public NumArt As Integer
    Public NumCliFatt As Integer

  End Structure

#End Region

#Region "Enumerations"

  Public Enum CheckItemResult
    OK
    CodiceNonUnivoco
    DescrizioneObbligatoria
  End Enum

#End Region

#Region "Public methods"

#Region "Agenti"

  Public Function GetItem(IDAgente As Integer) As Agente

    Dim SQL As String
    Dim DataReader As SqlClient.SqlDataReader
    Dim ret As Agente

    SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewAgente", "IDAgente", IDAgente)
    DataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)

    ' Defaults are set before reading, so an unmatched ID returns an item with ID -1 rather than
    ' zeros.
    ret.SetDefault()

    If DataReader.Read Then
      ret.ID = DataReader.Item("IDAgente")
      ' Text columns go through ToString, so a NULL value becomes an empty string.
      ret.Codice = DataReader.Item("Codice").ToString
      ret.Descrizione = DataReader.Item("Descrizione").ToString
      ret.Nota = DataReader.Item("Nota").ToString
      ret.TimeStamp = DataReader.Item("TimeStampCol")
      ret.NumCliFatt = DataReader.Item("NumCliFatt")
    End If
    DataReader.Close()

    Return ret

  End Function

  Public Sub AddItem(ByRef Item As Agente)

    Dim SP As New SqlDBStoredProc("uspInsAgente", "@TimeStampCol", "@IDAgente")

    SP.ParamNames = {"@Codice", "@Descrizione", "@Nota", "@TimeStampCol", "@IDAgente"}
    ' Nothing and -1 only fill the output slots; their results come back through SP.IDFieldValue
    ' and SP.TimeStampFieldValue.
    SP.ParamValues = {Item.Codice, Item.Descrizione, Item.Nota, Nothing, -1}

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.None, 360)
    Item.ID = SP.IDFieldValue
    Item.TimeStamp = SP.TimeStampFieldValue

  End Sub

  Public Sub UpdItem(ByRef Item As Agente)

    Dim SP As New SqlDBStoredProc("uspUpdAgente", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDAgente", "@Codice", "@Descrizione", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
    ' The timestamp read earlier goes in as @OriginalTimeStampCol, and the value returned
    ' afterwards replaces it in the structure.
    SP.ParamValues = {Item.ID, Item.Codice, Item.Descrizione, Item.Nota, Item.TimeStamp, Item.TimeStamp}

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.None, 360)
    Item.TimeStamp = SP.TimeStampFieldValue

  End Sub

  Public Sub DelItem(ByRef Item As Agente)

    Dim SP As New SqlDBStoredProc("uspDelAgente", Nothing, Nothing)

    SP.ParamNames = {"@IDAgente", "@TimeStampCol"}
    SP.ParamValues = {Item.ID, Item.TimeStamp}

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.None, 360)

  End Sub

  Public Function CheckItem(ByRef Item As Agente) As CheckItemResult

    ' Returns the first rule that fails, testing code uniqueness before the description.
    If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
      Return CheckItemResult.CodiceNonUnivoco
    End If
    If String.IsNullOrEmpty(Item.Descrizione) Then
      Return CheckItemResult.DescrizioneObbligatoria
    End If

    Return CheckItemResult.OK

  End Function

#End Region

#End Region

#Region "Constructor"

  Public Sub New(ByVal DBParams As DBParams)
    MyBase.New(DBParams, EntityName, "viewAgente", "IDAgente", "Codice", {"IDAgente"})
  End Sub

#End Region

End Class
