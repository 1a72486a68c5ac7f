' Manages VAT rate rows in the AliquotaIVA table. It reads rows into the AliquotaIVA structure,
' looks up IDs, codes and rates by value, and writes through insert, update and delete stored
' procedures. The lookups GetItemID and GetItemCode fall back to AddItem when no row matches, so a
' lookup can insert a row. Each row carries a row version in TimeStamp: GetItem and AddItem fill
' it, and UpdItem and DelItem send it back, so an item must be read or added before it is changed
' or removed. CheckItem validates an item before it is written.
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient

Partial Public Class AliquoteIVA
    Inherits AnagBaseItemWithIntIDAndStrCode


    ''' <summary>
    ''' Holds one rate row as a plain value. ID -1 marks an item that is not yet stored, and
    ''' TimeStamp holds the row version that updates and deletes must send back.
    ''' </summary>
    Public Structure AliquotaIVA
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Aliquota As Decimal
        Public FatturaPA_CodNatura As Sydadex.Base.Enumerati.AliquoteIVA_FatturaPA_Natura
        Public FatturaPA_RifNormativo As String
        Public Nota As String
        Public TimeStamp As Object
        ''' <summary>
        ''' Sets the values used for a new, unsaved item: ID -1, empty strings rather than Nothing,
        ''' rate 0 and nature 0. Every lookup that builds a new item calls it before filling the
        ''' fields it knows.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = String.Empty
            Descrizione = String.Empty
            Aliquota = 0D
            FatturaPA_CodNatura = 0
            FatturaPA_RifNormativo = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Result of CheckItem, which reports only the first rule that fails.
    ''' </summary>
    Public Enum CheckItemResult As Integer
        OK = 0
        CodiceNonUnivoco = 1
        DescrizioneObbligatoria = 2
        FatturaPA_Natura_Obbligatoria = 3
    End Enum

    '                 FUNCTIONS, PROCEDURES, SUBROUTINES
    ' ============================================================================

    Public Function GetItem(ByVal IDAliquotaIVA As Integer) As AliquotaIVA

        Dim SQLQuery As String, SqlDataReader As SqlDataReader
        Dim AliquotaIVA As AliquotaIVA

        ' Reads the table directly rather than a view.
        SQLQuery = String.Format("SELECT * FROM {0} WHERE IDAliquotaIVA = {1}", "AliquotaIVA", IDAliquotaIVA)
        SqlDataReader = _MSSqlServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult)
        AliquotaIVA = New AliquotaIVA
        ' The defaults stay in place when no row matches, so a caller detects a missing ID by the
        ' returned ID being -1.
        AliquotaIVA.SetDefault()
        If SqlDataReader.Read Then
            AliquotaIVA.ID = SqlDataReader.Item("IDAliquotaIVA")
            AliquotaIVA.Codice = SqlDataReader.Item("Codice").ToString
            AliquotaIVA.Descrizione = SqlDataReader.Item("Descrizione").ToString
            AliquotaIVA.Aliquota = SqlDataReader.Item("Aliquota")
            AliquotaIVA.FatturaPA_CodNatura = SqlDataReader.Item("FatturaPA_CodNatura")
            AliquotaIVA.FatturaPA_RifNormativo = SqlDataReader.Item("FatturaPA_RifNormativo").ToString
            AliquotaIVA.Nota = SqlDataReader.Item("Nota").ToString
            ' The row version is kept as an opaque object and is passed back unchanged by UpdItem
            ' and DelItem as the original version.
            AliquotaIVA.TimeStamp = SqlDataReader.Item("TimeStampCol")
        End If
        SqlDataReader.Close()
        Return AliquotaIVA

    End Function

    ''' <summary>
    ''' Returns the lowest IDAliquotaIVA with the given rate, also matching Codice when one is
    ''' given, or -1 when nothing matches. With MakeItem set, a new row is inserted instead of
    ''' returning -1.
    ''' </summary>
    Public Function GetItemID(ByVal Aliquota As Decimal, Optional Codice As String = Nothing, Optional MakeItem As Boolean = False) As Integer

        Dim SqlQuery As String, Obj As Object
        Dim AliquotaIVA As AliquotaIVA

        If String.IsNullOrEmpty(Codice) Then
            ' The invariant culture keeps a decimal point in the SQL literal, so a rate of 22.5 is
            ' written as 22.5 even where the current culture would give 22,5.
            SqlQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE Aliquota = {2} ORDER BY {3}",
                                    "IDAliquotaIVA", "AliquotaIVA", Aliquota.ToString(Globalization.CultureInfo.InvariantCulture), "IDAliquotaIVA")
        Else
            ' Single quotes in the code are doubled, so a code such as O'K becomes 'O''K' inside
            ' the literal.
            SqlQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE Codice = '{2}' AND Aliquota = {3} ORDER BY {4}",
                                    "IDAliquotaIVA", "AliquotaIVA", Codice.Replace("'", "''"), Aliquota.ToString(Globalization.CultureInfo.InvariantCulture), "IDAliquotaIVA")
        End If
        Obj = _MSSqlServer.ExecuteScalar(SqlQuery, _DBConn)
        ' ExecuteScalar gives Nothing when no row matches, which maps to -1.
        GetItemID = If(Obj Is Nothing, -1, CType(Obj, Integer))
        If GetItemID = -1 AndAlso MakeItem Then
            AliquotaIVA = New AliquotaIVA
            AliquotaIVA.SetDefault()
            If Not String.IsNullOrEmpty(Codice) Then
                AliquotaIVA.Codice = Codice
            End If
            ' Example: rate 10 with no code adds a row with an empty code and the description
            ' "Aliquota 10". The ID assigned by the insert is returned.
            AliquotaIVA.Descrizione = "Aliquota " & Aliquota
            AliquotaIVA.Aliquota = Aliquota
            AddItem(AliquotaIVA)
            GetItemID = AliquotaIVA.ID
        End If

    End Function

    ''' <summary>
    ''' Finds the first rate row with the given e-invoice nature code. There is no MakeItem flag
    ''' here, so whenever nothing matches, a zero-rate row for that nature is inserted and its new
    ''' ID returned.
    ''' </summary>
    Public Function GetItemID(ByVal FatturaPA_CodNatura As Sydadex.Base.Enumerati.AliquoteIVA_FatturaPA_Natura) As Integer

        Dim SqlQuery As String, Obj As Object
        Dim AliquotaIVA As AliquotaIVA

        ' The D format writes the enum as its integer value, so the query compares the numeric
        ' column rather than the enum name.
        SqlQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3:D} ORDER BY {4}",
                                "IDAliquotaIVA", "AliquotaIVA", "FatturaPA_CodNatura", FatturaPA_CodNatura, "IDAliquotaIVA")
        Obj = _MSSqlServer.ExecuteScalar(SqlQuery, _DBConn)
        GetItemID = If(Obj Is Nothing, -1, CType(Obj, Integer))
        If GetItemID = -1 Then
            AliquotaIVA = New AliquotaIVA
            AliquotaIVA.SetDefault()
            AliquotaIVA.FatturaPA_CodNatura = FatturaPA_CodNatura
            ' For a nature whose value is 2, the description becomes "I.V.A. Esente N2".
            AliquotaIVA.Descrizione = String.Format("I.V.A. Esente N{0:D}", FatturaPA_CodNatura)
            AliquotaIVA.Aliquota = 0D
            AddItem(AliquotaIVA)
            GetItemID = AliquotaIVA.ID
        End If

    End Function

    Public Overloads Function GetItemCode(ByVal Aliquota As Decimal) As String

        Dim SqlQuery As String, Obj As Object
        Dim AliquotaIVA As AliquotaIVA

        ' Only rows with a code and without a nature code are considered, and the first code in
        ' sort order is returned. A rate with no such row is added with its rate as its code.
        SqlQuery = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} = 0 AND {0} <> '' ORDER BY {5}",
                                "Codice", "AliquotaIVA", "Aliquota", Aliquota.ToString(Globalization.CultureInfo.InvariantCulture),
                                "FatturaPA_CodNatura", "Codice")
        Obj = _MSSqlServer.ExecuteScalar(SqlQuery, _DBConn)
        GetItemCode = If(Obj Is Nothing, String.Empty, Obj.ToString)
        ' An empty code from the query is treated the same as no row, so both lead to an insert.
        If String.IsNullOrEmpty(GetItemCode) Then
            AliquotaIVA = New AliquotaIVA
            AliquotaIVA.SetDefault()
            AliquotaIVA.FatturaPA_CodNatura = 0
            ' Example: rate 22 with no matching row adds a row with code "22", description "I.V.A.
            ' 22%" and nature 0, and "22" is returned.
            AliquotaIVA.Codice = Aliquota.ToString(Globalization.CultureInfo.InvariantCulture)
            AliquotaIVA.Descrizione = "I.V.A. " & Aliquota.ToString(Globalization.CultureInfo.InvariantCulture) & "%"
            AliquotaIVA.Aliquota = Aliquota
            AddItem(AliquotaIVA)
            GetItemCode = AliquotaIVA.Codice
        End If

    End Function

    ''' <summary>
    ''' Returns the ID of the row flagged FLDefault = 1, or -1 when no row is flagged. If several
    ''' rows are flagged, the first value the server returns is used.
    ''' </summary>
    Public Function GetDefaultItemID() As Integer

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("Select {0} FROM {1} WHERE {2} = 1",
                                                        "IDAliquotaIVA", "AliquotaIVA", "FLDefault"), _DBConn)
        Return If(Obj Is Nothing, -1, CType(Obj, Integer))

    End Function

    ''' <summary>
    ''' Item is passed ByRef so that the ID and row version produced by the insert are written back
    ''' into the caller's copy of the structure.
    ''' </summary>
    Public Sub AddItem(ByRef Item As AliquotaIVA)

        Dim SqlDBStoredProc As SqlDBStoredProc

        ' The two extra names mark the row-version and ID parameters as outputs, whose values are
        ' read back after the call.
        SqlDBStoredProc = New SqlDBStoredProc("uspInsAliquotaIVA", "@TimeStampCol", "@IDAliquotaIVA")
        With SqlDBStoredProc
            ' Names and values are matched by position, so both arrays must keep the same order.
            ' The two output slots start as DBNull and -1.
            .ParamNames = New String() {"@Codice", "@Descrizione", "@Aliquota", "@FatturaPA_CodNatura", "@FatturaPA_RifNormativo", "@Nota", "@TimeStampCol", "@IDAliquotaIVA"}
            ' The nature code is sent as its numeric text, for example "2", not as the enum name.
            .ParamValues = New Object() {Item.Codice, Item.Descrizione, Item.Aliquota, Item.FatturaPA_CodNatura.ToString("D"),
                                         Item.FatturaPA_RifNormativo, Item.Nota, DBNull.Value, -1}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)
        Item.ID = SqlDBStoredProc.IDFieldValue
        Item.TimeStamp = SqlDBStoredProc.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As AliquotaIVA)

        Dim SqlDBStoredProc As SqlDBStoredProc

        SqlDBStoredProc = New SqlDBStoredProc("uspUpdAliquotaIVA", "@TimeStampCol")
        With SqlDBStoredProc
            .ParamNames = New String() {"@IDAliquotaIVA", "@Codice", "@Descrizione", "@Aliquota", "@FatturaPA_CodNatura",
                                        "@FatturaPA_RifNormativo", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.Aliquota, Item.FatturaPA_CodNatura.ToString("D"),
                                         Item.FatturaPA_RifNormativo, Item.Nota, Item.TimeStamp, DBNull.Value}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)
        Item.TimeStamp = SqlDBStoredProc.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by ID together with the row version held in Item, which has to come from GetItem,
    ''' AddItem or UpdItem.
    ''' </summary>
    Public Sub DelItem(ByRef Item As AliquotaIVA)

        Dim SqlDBStoredProc As SqlDBStoredProc

        SqlDBStoredProc = New SqlDBStoredProc("uspDelAliquotaIVA")
        With SqlDBStoredProc
            .ParamNames = New String() {"@IDAliquotaIVA", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With
        _MSSqlServer.ExecStoredProcedure(SqlDBStoredProc, _DBConn, MSSqlServer.ReturnValueType.ReturnStatus)

    End Sub

    '                 FUNCTIONS, PROCEDURES, SUBROUTINES
    ' ============================================================================

    Public Function CheckItem(ByRef Item As AliquotaIVA, ByVal GestioneFatturaElettronicaAttiva As Boolean) As CheckItemResult

        ' Checks run in order and stop at the first failure: code uniqueness against other IDs,
        ' then description, then nature. Example: rate 0 with nature 0 gives
        ' FatturaPA_Natura_Obbligatoria when e-invoicing is on, and passes this rule when it is
        ' off.
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        ElseIf GestioneFatturaElettronicaAttiva AndAlso Item.Aliquota.Equals(0D) AndAlso Item.FatturaPA_CodNatura = 0 Then
            Return CheckItemResult.FatturaPA_Natura_Obbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function

    '                 FUNCTIONS, PROCEDURES, SUBROUTINES
    ' ============================================================================

    Public Function GetAliquotaByCod(ByVal Codice As String) As Decimal

        Dim SQLQuery As String, Obj As Object

        ' Returns the rate stored under an exact code, or 0 when no row has that code.
        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", _
                                    "Aliquota", "AliquotaIVA", "Codice", Replace(Codice, "'", "''"))
        Obj = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
        Return If(Obj Is Nothing, 0, CType(Obj, Decimal))

    End Function

    Public Function GetAliquotaDefault() As Decimal

        Dim SQLQuery As String, Obj As Object

        ' Reads the rate of the row flagged FLDefault = 1; if several are flagged, the first value
        ' returned is used.
        SQLQuery = String.Format("SELECT {0} FROM {1} WHERE {2} = 1",
                                    "Aliquota", "AliquotaIVA", "FLDefault")
        Obj = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
        Return CType(Obj, Decimal)

    End Function

    Public Function GetAliquote() As Collection(Of Decimal)

        Dim SQLQuery As String, SqlDataReader As SqlDataReader
        Dim Aliquote As Collection(Of Decimal)

        ' Each distinct rate appears once, in ascending order. Example: rows with 4, 22, 22 and 10
        ' give 4, 10, 22.
        SQLQuery = String.Format("SELECT DISTINCT {0} FROM {1} ORDER BY {2}",
                                    "Aliquota", "AliquotaIVA", "Aliquota")
        SqlDataReader = _MSSqlServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)
        Aliquote = New Collection(Of Decimal)
        Do While SqlDataReader.Read
            Aliquote.Add(SqlDataReader.Item("Aliquota"))
        Loop
        SqlDataReader.Close()
        Return Aliquote

    End Function

    Sub New(ByVal DBParams As MSSqlServer.DBParams)

        ' The base class receives the table name in both of its first two name positions, where
        ' Classi and SottoClassi pass a view as the second. IDAliquotaIVA is the key and Codice
        ' the code column.
        MyBase.New(DBParams, "AliquotaIVA", "AliquotaIVA", "IDAliquotaIVA", "Codice", New String() {"IDAliquotaIVA"})

    End Sub

End Class
