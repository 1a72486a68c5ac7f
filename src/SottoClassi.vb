' Manages sub-class rows in the SottoClasse table; each sub-class belongs to a class, and its code
' must be unique within that class. Reads go through viewSottoClasse, while writes go through
' insert, update and delete stored procedures. Each write logs its parameter names and values at
' debug level once the call returns. The row version filled by GetItem or AddItem must be sent
' back by UpdItem and DelItem, and GetItemID can create a missing sub-class on demand.
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared
Imports System.Data.SqlClient


Public Class SottoClassi
    Inherits AnagBaseItemWithIntIDAndStrCode


    ''' <summary>
    ''' One sub-class row, linked to its parent through IDClasse; -1 in an ID field means it is not
    ''' set or not stored.
    ''' </summary>
    Public Structure SottoClasse
        Public ID As Integer
        Public IDClasse As Integer
        Public Codice As String
        Public Descrizione As String
        Public Nota As String
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            IDClasse = -1
            Codice = String.Empty
            Descrizione = String.Empty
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

    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal IDClasse As Integer, ByVal IDSottoClasse As Integer) As Boolean

        Dim NumItems As Integer, SQLQuery As String

        ' Counts rows under the same class with the trimmed code. For an existing item its own row
        ' is excluded. Example: sub-class 12 with code "B" under class 5 gives WHERE IDClasse = 5
        ' AND Codice = 'B' AND IDSottoClasse <> 12.
        SQLQuery = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2} AND {3} = '{4}'{5}", _
                                "SottoClasse", _
                                "IDClasse", IDClasse, _
                                "Codice", Codice.Trim.Replace("'", "''"), _
                                If(IDSottoClasse = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDSottoClasse", IDSottoClasse)))

        NumItems = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
        ' The code is unique only when no other row under that class uses it.
        Return (NumItems = 0)

    End Function

    Public Sub AddItem(ByRef Item As SottoClasse)

        Dim SqlDBStoredProc As SqlDBStoredProc

        ' The row-version and ID parameters are outputs. Their values are copied back into the
        ' ByRef item after the call.
        SqlDBStoredProc = New SqlDBStoredProc("uspInsSottoClasse", "@TimeStampCol", "@IDSottoClasse")
        With SqlDBStoredProc
            ' Names and values are matched by position, so the two arrays must stay in the same
            ' order.
            .ParamNames = New String() {"@IDClasse", "@Codice", "@Descrizione", "@Nota", "@TimeStampCol", "@IDSottoClasse"}
            .ParamValues = New Object() {Item.IDClasse, Item.Codice, Item.Descrizione, Item.Nota, DBNull.Value, -1}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)
        Item.ID = SqlDBStoredProc.IDFieldValue
        Item.TimeStamp = SqlDBStoredProc.TimeStampFieldValue

        ' The log runs only after the procedure call returns, so a call that throws writes no log
        ' entry.
        Log.WriteSPLog(Log.LevelType.DebugInfo, Log.LoggerType.Application, "SottoClassi AddItem", SqlDBStoredProc.ParamNames, SqlDBStoredProc.ParamValues)

    End Sub

    Public Sub UpdItem(ByRef Item As SottoClasse)

        Dim SqlDBStoredProc As SqlDBStoredProc

        SqlDBStoredProc = New SqlDBStoredProc("uspUpdSottoClasse", "@TimeStampCol")
        With SqlDBStoredProc
            ' The version read earlier goes in as @OriginalTimeStampCol, and the new version
            ' returned in @TimeStampCol replaces it on the item, ready for a later update or
            ' delete.
            .ParamNames = New String() {"@IDSottoClasse", "@IDClasse", "@Codice", "@Descrizione", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.IDClasse, Item.Codice, Item.Descrizione, Item.Nota, Item.TimeStamp, DBNull.Value}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)
        Item.TimeStamp = SqlDBStoredProc.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.DebugInfo, Log.LoggerType.Application, "SottoClassi UpdItem", SqlDBStoredProc.ParamNames, SqlDBStoredProc.ParamValues)

    End Sub

    Public Sub DelItem(ByRef Item As SottoClasse)

        Dim SqlDBStoredProc As SqlDBStoredProc

        SqlDBStoredProc = New SqlDBStoredProc("uspDelSottoClasse")
        With SqlDBStoredProc
            .ParamNames = New String() {"@IDSottoClasse", "@TimeStampCol"}
            ' Deletes by ID with the row version currently held in Item.
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)

        Log.WriteSPLog(Log.LevelType.DebugInfo, Log.LoggerType.Application, "SottoClassi DelItem", SqlDBStoredProc.ParamNames, SqlDBStoredProc.ParamValues)

    End Sub

    ''' <summary>
    ''' Returns the ID of the sub-class with this code under the given class, or -1 when none
    ''' exists. With MakeItem set, a missing sub-class is inserted and its new ID returned.
    ''' </summary>
    Public Function GetItemID(ByVal IDClasse As Integer,
                              ByVal Codice As String,
                              Optional MakeItem As Boolean = False,
                              Optional Descrizione As String = Nothing) As Integer

        Dim SQLQuery As String, Obj As Object
        Dim SottoClasse As SottoClasse

        ' With an empty code or no parent class, -1 is returned at once and nothing is created,
        ' even when MakeItem is set.
        If String.IsNullOrEmpty(Codice) OrElse IDClasse = -1 Then
            Return -1
        End If

        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'",
                                 "IDSottoClasse", "SottoClasse", "IDClasse", IDClasse, "Codice", Codice.Replace("'", "''"))
        Obj = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
        ' Both no row and a NULL value map to -1.
        GetItemID = If(Obj Is Nothing OrElse IsDBNull(Obj), -1, CType(Obj, Integer))
        If GetItemID = -1 AndAlso MakeItem Then
            SottoClasse = New SottoClasse
            SottoClasse.SetDefault()
            SottoClasse.IDClasse = IDClasse
            SottoClasse.Codice = Codice.ToString
            ' Without a given description, code "B2" produces the description "Sotto Classe B2".
            SottoClasse.Descrizione = If(String.IsNullOrEmpty(Descrizione), String.Format("Sotto Classe {0}", Codice), Descrizione)
            AddItem(SottoClasse)
            GetItemID = SottoClasse.ID
        End If

    End Function

    Public Function GetItem(ByVal IDSottoClasse As Integer) As SottoClasse

        Dim sqlDataReader As SqlDataReader
        Dim SottoClasse As SottoClasse

        ' Reads through viewSottoClasse rather than the table, taking only the first matching row.
        sqlDataReader = _MSSqlServer.ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                                                    "viewSottoClasse", "IDSottoClasse", IDSottoClasse), _DBConn,
                                                                    CommandBehavior.SingleResult, 360)
        SottoClasse = New SottoClasse
        SottoClasse.SetDefault()
        ' When no row matches, the defaults set above are returned, so ID stays -1.
        If sqlDataReader.Read Then
            SottoClasse.ID = sqlDataReader.Item("IDSottoClasse")
            SottoClasse.IDClasse = sqlDataReader.Item("IDClasse")
            SottoClasse.Codice = sqlDataReader.Item("Codice").ToString
            SottoClasse.Descrizione = sqlDataReader.Item("Descrizione").ToString
            SottoClasse.Nota = sqlDataReader.Item("Nota").ToString
            SottoClasse.TimeStamp = sqlDataReader.Item("TimeStampCol")
        End If
        sqlDataReader.Close()
        Return SottoClasse

    End Function

    '                 FUNCTIONS, PROCEDURES, SUBROUTINES
    ' ============================================================================

    Public Function CheckItem(ByRef Item As SottoClasse) As CheckItemResult

        ' Checks run in order and stop at the first failure: a code is required, then it must be
        ' unique within the parent class, then a description is required.
        If String.IsNullOrEmpty(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.IDClasse, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function

    Sub New(ByVal DBParams As MSSqlServer.DBParams)

        ' The base class receives the table, the view used for reads, the IDSottoClasse key and
        ' the Codice code column.
        MyBase.New(DBParams, "SottoClasse", "viewSottoClasse", "IDSottoClasse", "Codice", New String() {"IDSottoClasse"})

    End Sub

End Class
