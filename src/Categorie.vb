' Manages product categories. It lists categories that still have active articles in a cash
' department, optionally only those with articles in stock at a point of sale, and it reads,
' inserts, updates and deletes single categories, logging each stored-procedure write. Lookup
' methods find a category ID by code, by description or by the tobacco flag, and they call AddItem
' when nothing matches, so a lookup can insert a row. Writes copy the new ID and row timestamp
' back into the caller's Categoria through ByRef, and UpdItem and DelItem send that timestamp, so
' an item should come from GetItem or an earlier save first.
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

Public Class Categorie

  Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Constants"

  Private Const EntityName As String = "Categoria"

#End Region

#Region "Public methods"

#Region "Search methods"

  ''' <summary>
  ''' Builds the select list from Fields joined with commas, or selects all columns when none are
  ''' given. It keeps only categories used by at least one article of the given department whose
  ''' CodStato is neither CessataProduzione nor InAttesa. The :D format writes each enum as its
  ''' number, not its name, so for department 3 the filter reads WHERE IDCategoria IN (SELECT
  ''' DISTINCT IDCategoria FROM Articolo WHERE IDRepartoCassa = 3 AND NOT CodStato IN (...)) with
  ''' the two status numbers.
  ''' </summary>
  Public Function ItemList(IDRepartoCassa As Integer, Optional Fields() As String = Nothing, _
                           Optional Sort As String = Nothing) As DataTable

    Dim SQL As String

    If Fields Is Nothing OrElse Fields.Length = 0 Then
      SQL = String.Format("SELECT * FROM {0} ", "viewCategoria")
    Else
      SQL = String.Format("SELECT {0} FROM {1} ", String.Join(",", Fields), "viewCategoria")
    End If
    SQL = SQL & String.Format("WHERE {0} IN " &
                              "(SELECT DISTINCT {0} FROM Articolo " &
                              "WHERE {1} = {2} " &
                              "AND NOT {3} IN ({4:D},{5:D}))",
                               "IDCategoria",
                               "IDRepartoCassa", IDRepartoCassa, "CodStato", Articolo_CodStato.CessataProduzione, Articolo_CodStato.InAttesa)
    ' Sort is appended as given, so it must be valid SQL, such as Descrizione or Codice DESC.
    If Not String.IsNullOrEmpty(Sort) Then
      SQL = SQL & " ORDER BY " & Sort
    End If

    Return _MSSqlServer.GetDataTable(SQL, _DBConn, "IDCategoria", 360, Nothing)

  End Function

  ''' <summary>
  ''' Restituisce un'elenco di categorie in base al Reparto di Cassa ed al Punto Vendita scelto
  ''' </summary>
  Public Function ItemListByDepartmentID(IDRepCassa As Integer, Optional IDPV As Integer = -1,
                                         Optional Fields() As String = Nothing, Optional Sort As String = Nothing) As DataTable

    Dim SQL As String

    If Fields Is Nothing OrElse Fields.Length = 0 Then
      SQL = String.Format("SELECT * FROM {0} ", "viewCategoria")
    Else
      SQL = String.Format("SELECT {0} FROM {1} ", String.Join(",", Fields), "viewCategoria")
    End If
    ' With the default IDPV of -1, the filter is ItemList's except that the department ID is
    ' quoted. Otherwise each article must also have a row in viewArticolo_PuntoVendita_Contatori
    ' for that point of sale with QtaGiacenza above zero, so for IDPV 5 a category whose articles
    ' have no stock at 5 is left out.
    If IDPV = -1 Then
      SQL = SQL & String.Format("WHERE {0} IN " &
                              "(SELECT DISTINCT {1} FROM {2} " &
                              "WHERE {3} = '{4}' " &
                              "AND NOT {5} IN ({6:D},{7:D}))", "IDCategoria", "IDCategoria", "Articolo",
                               "IDRepartoCassa", IDRepCassa, "CodStato", Articolo_CodStato.CessataProduzione, Articolo_CodStato.InAttesa)
    Else
      ' Controllo in base al Punto vendita
      SQL = SQL & String.Format("WHERE {0} IN " &
                              "(SELECT DISTINCT {1} FROM {2} " &
                              "INNER JOIN {3} " &
                              "ON {3}.{4} = {5} " &
                              "AND {3}.{6} = {2}.{6} " &
                              "AND {3}.{7} > 0 " &
                              "WHERE {8} = '{9}' " &
                              "AND NOT {10} IN ({11:D},{12:D}))",
                               "IDCategoria", "IDCategoria", "Articolo",
                               "viewArticolo_PuntoVendita_Contatori", "IDPV", IDPV, "IDArt", "QtaGiacenza",
                               "IDRepartoCassa", IDRepCassa, "CodStato", Articolo_CodStato.CessataProduzione, Articolo_CodStato.InAttesa)
    End If
    If Not String.IsNullOrEmpty(Sort) Then
      SQL = SQL & " ORDER BY " & Sort
    End If

    Return _MSSqlServer.GetDataTable(SQL, _DBConn, "IDCategoria", 360, Nothing)

  End Function

#End Region

#Region "Insert, Update, Delete, Check methods"

  Public Sub AddItem(ByRef Item As Categoria)

    Dim SP As New SqlDBStoredProc("uspInsCategoria", "@TimeStampCol", "@IDCategoria")

    SP.ParamNames = {"@Codice", "@Descrizione", "@FLTabacchi", "@Nota", "@TimeStampCol", "@IDCategoria"}
    ' IsTabacchi is stored as 1 or 0 in @FLTabacchi; Nothing and -1 only fill the output slots
    ' read back below.
    SP.ParamValues = {Item.Codice, Item.Descrizione, If(Item.IsTabacchi, 1, 0), Item.Nota, Nothing, -1}

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.None, 360)
    Item.ID = SP.IDFieldValue
    Item.TimeStamp = SP.TimeStampFieldValue

    ' The log line is reached only when the procedure returns without an exception.
    Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.Default, "Categorie AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub UpdItem(ByRef Item As Categoria)

    Dim SP As New SqlDBStoredProc("uspUpdCategoria", "@TimeStampCol", Nothing)

    SP.ParamNames = {"@IDCategoria", "@Codice", "@Descrizione", "@FLTabacchi", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
    ' The current timestamp goes in as @OriginalTimeStampCol and is then replaced by the value
    ' returned in @TimeStampCol.
    SP.ParamValues = {Item.ID, Item.Codice, Item.Descrizione, If(Item.IsTabacchi, 1, 0), Item.Nota, Item.TimeStamp, Nothing}

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.None, 360)
    Item.TimeStamp = SP.TimeStampFieldValue

    Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.Default, "Categorie UpdItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub DelItem(ByRef Item As Categoria)

    Dim SP As New SqlDBStoredProc("uspDelCategoria", Nothing, Nothing)

    SP.ParamNames = {"@IDCategoria", "@TimeStampCol"}
    SP.ParamValues = {Item.ID, Item.TimeStamp}

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.None, 360)

    Log.WriteSPLog(Log.LevelType.Log, Log.LoggerType.Default, "Categorie DelItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  ''' <summary>
  ''' An empty code returns -1 without a query. The code is quoted with doubled apostrophes and
  ''' trimmed. If no row matches and MakeItem is True, a category is inserted with the trimmed code,
  ''' and a missing description becomes Categoria plus the code, so code A1 yields Categoria A1.
  ''' With MakeItem False, an unknown code returns -1.
  ''' </summary>
  Public Function GetItemID(Codice As String, MakeItem As Boolean, Optional Descrizione As String = Nothing) As Integer

    If String.IsNullOrEmpty(Codice) Then
      Return -1
    End If

    Dim SQL As String
    Dim FldVal As Object
    Dim retVal As Integer

    SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", "IDCategoria", "Categoria", "Codice", Codice.Replace("'", "''").Trim)
    FldVal = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
    ' No row and a NULL column both map to -1.
    retVal = If(FldVal Is Nothing OrElse IsDBNull(FldVal), -1, CInt(FldVal))
    If retVal = -1 Then
      If MakeItem Then
        Dim Item As Categoria
        Item.SetDefault()
        Item.Codice = Codice.Trim
        Item.Descrizione = If(String.IsNullOrEmpty(Descrizione), String.Format("Categoria {0}", Codice), Descrizione)
        AddItem(Item)
        retVal = Item.ID
      End If
    End If

    Return retVal

  End Function

  ''' <summary>
  ''' Unlike GetItemID, this always inserts when the trimmed description is not found, creating a
  ''' category with that description and an empty code.
  ''' </summary>
  Public Function GetItemID_ByDescr(Descrizione As String) As Integer

    If String.IsNullOrEmpty(Descrizione) Then
      Return -1
    End If

    Dim FldVal As Object
    Dim retVal As Integer

    FldVal = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", "IDCategoria", "Categoria", "Descrizione", Descrizione.Trim.Replace("'", "''")), _DBConn)
    retVal = If(FldVal Is Nothing, -1, CInt(FldVal))
    If retVal = -1 Then
      Dim Item As Categoria
      Item.SetDefault()
      Item.Descrizione = Descrizione.Trim
      AddItem(Item)
      retVal = Item.ID
    End If

    Return retVal

  End Function

  ''' <summary>
  ''' Finds a category flagged as tobacco. If there is none, it inserts one named Tabacchi with the
  ''' flag set, so later calls find it.
  ''' </summary>
  Public Function GetItemID_Tabaccchi() As Integer

    Dim FldVal As Object
    Dim retVal As Integer

    FldVal = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "IDCategoria", "Categoria", "FLTabacchi"), _DBConn)
    retVal = If(FldVal Is Nothing, -1, CInt(FldVal))
    If retVal = -1 Then
      Dim Item As Categoria
      Item.SetDefault()
      Item.Descrizione = "Tabacchi"
      Item.IsTabacchi = True
      AddItem(Item)
      retVal = Item.ID
    End If

    Return retVal

  End Function

#End Region

#Region "Item and check methods"

  Public Function GetItem(IDCategoria As Integer) As Categoria

    Dim SQL As String
    Dim DataReader As SqlClient.SqlDataReader
    Dim ret As Categoria

    SQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewCategoria", "IDCategoria", IDCategoria)
    DataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)

    ' Defaults are set first, so an unknown ID returns an item with ID -1.
    ret.SetDefault()

    If DataReader.Read Then
      ret.ID = DataReader.Item("IDCategoria")
      ret.Codice = DataReader.Item("Codice").ToString
      ret.Descrizione = DataReader.Item("Descrizione").ToString
      ret.IsTabacchi = DataReader.Item("FLTabacchi")
      ret.Nota = DataReader.Item("Nota").ToString
      ret.TimeStamp = DataReader.Item("TimeStampCol")
    End If
    DataReader.Close()

    Return ret

  End Function

  Public Function CheckItem(ByRef Item As Categoria) As CheckItemResult

    ' Checks run in order and the first failure is returned; an empty code is rejected before the
    ' uniqueness query runs.
    If String.IsNullOrEmpty(Item.Codice) Then
      Return CheckItemResult.CodiceObbligatorio
    End If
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
    MyBase.New(DBParams, EntityName, "viewCategoria", "IDCategoria", "Codice", {"IDCategoria"})
  End Sub

#End Region

#Region "Structures"

  Public Structure Categoria
    Public ID As Integer
    Public Codice As String
    Public Descrizione As String
    Public IsTabacchi As Boolean
    Public Nota As String
    Public TimeStamp As Object
    ''' <summary>
    ''' Call this before filling a new item: a declared Categoria otherwise has ID 0 and Nothing
    ''' strings, while -1 marks an item that is not saved or not found.
    ''' </summary>
    Public Sub SetDefault()
      ID = -1
      Codice = String.Empty
      Descrizione = String.Empty
      IsTabacchi = False
      Nota = String.Empty
      TimeStamp = Nothing
    End Sub
  End Structure

#End Region

#Region "Enumerations"

  Public Enum CheckItemResult
    OK
    CodiceObbligatorio
    CodiceNonUnivoco
    DescrizioneObbligatoria
  End Enum

#End Region

End Class
