' Manages class rows in the Classe table; each class belongs to a category, and its code must be
' unique within that category. Reads go through viewClasse, while writes go through insert, update
' and delete stored procedures. Each write logs its parameter names and values at debug level once
' the call returns. The row version filled by GetItem or AddItem must be sent back by UpdItem and
' DelItem, and GetItemID can create a missing class on demand.
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared
Imports System.Data.SqlClient


Public Class Classi
    Inherits AnagBaseItemWithIntIDAndStrCode


    ''' <summary>
    ''' One class row. IDCategoria links it to its category and IDRepartoCassa is optional; -1 in an
    ''' ID field means it is not set.
    ''' </summary>
    Public Structure Classe
        Public ID As Integer
        Public IDCategoria As Integer
        Public Codice As String
        Public Descrizione As String
        Public IDRepartoCassa As Integer
        Public Nota As String
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            IDCategoria = -1
            Codice = String.Empty
            Descrizione = String.Empty
            IDRepartoCassa = -1
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Result of CheckItem; only the first failing rule is reported.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum

    '                 FUNCTIONS, PROCEDURES, SUBROUTINES
    ' ============================================================================

    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDCategoria As Integer, ByVal IDClasse As Integer) As Boolean

        Dim NumItems As Integer, SQLQuery As String

        ' Counts rows in the same category with the trimmed code. For an existing item its own row
        ' is excluded, so saving it unchanged is not a clash. Example: class 7 with code "A" in
        ' category 3 gives WHERE IDCategoria = 3 AND Codice = 'A' AND IDClasse <> 7.
        SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2} AND {3} = '{4}'{5}", _
                                "Classe", _
                                "IDCategoria", IDCategoria, _
                                "Codice", Codice.Trim.Replace("'", "''"), _
                                If(IDClasse = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDClasse", IDClasse)))

        NumItems = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
        ' The code is unique only when no other row in that category uses it.
        Return (NumItems = 0)

    End Function

    Public Sub AddItem(ByRef Item As Classe)

        Dim SqlDBStoredProc As SqlDBStoredProc

        ' The row-version and ID parameters are outputs. Their values are copied back into the
        ' ByRef item after the call.
        SqlDBStoredProc = New SqlDBStoredProc("uspInsClasse", "@TimeStampCol", "@IDClasse")
        With SqlDBStoredProc
            ' Names and values are matched by position, so the two arrays must stay in the same
            ' order.
            .ParamNames = New String() {"@IDCategoria", "@Codice", "@Descrizione", "@Nota", "@IDRepartoCassa", "@TimeStampCol", "@IDClasse"}
            .ParamValues = New Object() {Item.IDCategoria, Item.Codice, Item.Descrizione, Item.Nota, Item.IDRepartoCassa, DBNull.Value, -1}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)
        Item.ID = SqlDBStoredProc.IDFieldValue
        Item.TimeStamp = SqlDBStoredProc.TimeStampFieldValue

        ' The log runs only after the procedure call returns, so a call that throws writes no log
        ' entry.
        Log.WriteSPLog(Log.LevelType.DebugInfo, Log.LoggerType.Application, "Classi AddItem", SqlDBStoredProc.ParamNames, SqlDBStoredProc.ParamValues)

    End Sub

    Public Sub UpdItem(ByRef Item As Classe)

        Dim SqlDBStoredProc As SqlDBStoredProc

        SqlDBStoredProc = New SqlDBStoredProc("uspUpdClasse", "@TimeStampCol")
        With SqlDBStoredProc
            ' The version read earlier goes in as @OriginalTimeStampCol, and the new version
            ' returned in @TimeStampCol replaces it on the item, ready for a later update or
            ' delete.
            .ParamNames = New String() {"@IDClasse", "@IDCategoria", "@Codice", "@Descrizione", "@Nota", "@IDRepartoCassa", "@OriginalTimeStampCol", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.IDCategoria, Item.Codice, Item.Descrizione, Item.Nota, Item.IDRepartoCassa, Item.TimeStamp, DBNull.Value}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)
        Item.TimeStamp = SqlDBStoredProc.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.DebugInfo, Log.LoggerType.Application, "Classi UpdItem", SqlDBStoredProc.ParamNames, SqlDBStoredProc.ParamValues)

    End Sub

    Public Sub DelItem(ByRef Item As Classe)

        Dim SqlDBStoredProc As SqlDBStoredProc

        SqlDBStoredProc = New SqlDBStoredProc("uspDelClasse")
        With SqlDBStoredProc
            .ParamNames = New String() {"@IDClasse", "@TimeStampCol"}
            ' Deletes by ID with the row version currently held in Item.
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)

        Log.WriteSPLog(Log.LevelType.DebugInfo, Log.LoggerType.Application, "Classi DelItem", SqlDBStoredProc.ParamNames, SqlDBStoredProc.ParamValues)

    End Sub

    ''' <summary>
    ''' Returns the ID of the class with this code in the given category, or -1 when none exists.
    ''' With MakeItem set, a missing class is inserted and its new ID returned.
    ''' </summary>
    Public Function GetItemID(ByVal IDCategoria As Integer,
                              ByVal Codice As String,
                              Optional MakeItem As Boolean = False,
                              Optional Descrizione As String = Nothing) As Integer

        Dim SQLQuery As String, Obj As Object
        Dim Classe As Classe

        ' With an empty code or no category, -1 is returned at once and nothing is created, even
        ' when MakeItem is set.
        If String.IsNullOrEmpty(Codice) OrElse IDCategoria = -1 Then
            Return -1
        End If

        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} And {4} = '{5}'",
                                 "IDClasse", "Classe", "IDCategoria", IDCategoria, "Codice", Codice.Replace("'", "''"))
        Obj = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
        ' Both no row and a NULL value map to -1.
        GetItemID = If(Obj Is Nothing OrElse IsDBNull(Obj), -1, CType(Obj, Integer))
        If GetItemID = -1 AndAlso MakeItem Then
            Classe = New Classe
            Classe.SetDefault()
            Classe.IDCategoria = IDCategoria
            Classe.Codice = Codice
            ' Without a given description, code "A1" produces the description "Classe A1".
            Classe.Descrizione = If(String.IsNullOrEmpty(Descrizione), String.Format("Classe {0}", Codice), Descrizione)
            AddItem(Classe)
            GetItemID = Classe.ID
        End If

    End Function

    Public Function GetItem(ByVal IDClasse As Integer) As Classe

        Dim sqlDataReader As SqlDataReader
        Dim Classe As Classe

        ' Reads through viewClasse rather than the table, taking only the first matching row.
        sqlDataReader = _MSSqlServer.ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                                                    "viewClasse", "IDClasse", IDClasse), _DBConn,
                                                                    CommandBehavior.SingleResult, 360)
        Classe = New Classe
        Classe.SetDefault()
        ' When no row matches, the defaults set above are returned, so ID stays -1.
        If sqlDataReader.Read Then
            Classe.ID = sqlDataReader.Item("IDClasse")
            Classe.IDCategoria = sqlDataReader.Item("IDCategoria")
            Classe.Codice = sqlDataReader.Item("Codice").ToString
            Classe.Descrizione = sqlDataReader.Item("Descrizione").ToString
            Classe.IDRepartoCassa = sqlDataReader.Item("IDRepartoCassa")
            Classe.Nota = sqlDataReader.Item("Nota").ToString
            Classe.TimeStamp = sqlDataReader.Item("TimeStampCol")
        End If
        sqlDataReader.Close()
        Return Classe

    End Function

    '                 FUNCTIONS, PROCEDURES, SUBROUTINES
    ' ============================================================================

    Public Function CheckItem(ByRef Item As Classe) As CheckItemResult

        ' Checks run in order and stop at the first failure: a code is required, then it must be
        ' unique within the category, then a description is required.
        If String.IsNullOrEmpty(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.IDCategoria, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function

    Sub New(ByVal DBParams As MSSqlServer.DBParams)

        ' The base class receives the table, the view used for reads, the IDClasse key and the
        ' Codice code column.
        MyBase.New(DBParams, "Classe", "viewClasse", "IDClasse", "Codice", New String() {"IDClasse"})

    End Sub

End Class
