' Reads and writes rows of the BancoBilancia table for the BancoBilancia structure. Reads use
' inline SQL run through the inherited _MSSqlServer and _DBConn. Inserts, updates and deletes go
' through stored procedures that exchange the row's TimeStamp. Callers must keep the TimeStamp
' returned by GetItem, AddItem or UpdItem and pass it back on the next UpdItem or DelItem.
' CheckItem validates an item before it is stored, and GetItemID can create a missing item on
' demand.
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient
Imports Sydadex.Shared

Public Class BanchiBilancia
	Inherits AnagBaseItemWithIntID

#Region "Constants"

    Private Const TBNAME_DATA_MAIN As String = "BancoBilancia"
    Private Const VIEW_NAME_DATA_MAIN As String = "BancoBilancia"
    Private Const VIEW_ID_FIELD_NAME As String = "IDBancoBilancia"

#End Region

#Region "Structures"
    ''' <summary>
    ''' ID -1 marks an item not yet stored, and both GetItemID and CheckUniqueItemCod rely on it, so
    ''' a new instance must go through SetDefault. Without it, ID is 0 and the strings are Nothing.
    ''' </summary>
    Public Structure BancoBilancia
        Dim ID As Integer
        Dim Numero As Byte
        Dim Descrizione As String
        Dim PrefissoEANSingleTicket As String
        Dim Nota As String
        ''' <summary>
        ''' Holds the TimeStampCol value as returned by the database, without interpreting it;
        ''' UpdItem and DelItem send it back to the procedures.
        ''' </summary>
        Dim TimeStamp As Object
        
        Public Sub SetDefault()
            ID = -1
            Numero = 0
            Descrizione = String.Empty
            PrefissoEANSingleTicket = String.Empty
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' CheckItem tests the conditions in this order and returns the first one that fails.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        NumeroObbligatorio
        NumeroNonUnivoco
        DescrizioneObbligatoria
    End Enum

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Verifica se il codice di banco di bilancia NON è duplicato
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Numero As Byte, ByVal ItemID As Integer) As Boolean
        Dim strSQL As String
        ' With ItemID -1 every row with that Numero counts. Otherwise the item's own row is
        ' excluded, so an update that keeps its number does not collide with itself. For example,
        ' item 5 with Numero 3 counts rows WHERE IDBancoBilancia <> 5 AND Numero = 3, gets 0 and
        ' passes.
        If ItemID = -1 Then
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE Numero = {1}", TBNAME_DATA_MAIN, Numero)
        Else
            strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDBancoBilancia <> {1} AND Numero = {2}", TBNAME_DATA_MAIN, ItemID, Numero)
        End If
        Return (CInt(_MSSqlServer.ExecuteScalar(strSQL, _DBConn)) = 0)
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Ritorna il codice del banco di bilancia dal numero
    ''' </summary>
    ''' <param name="Numero">numero del banco di bilancia</param>
    ''' <param name="MakeItem">TRUE se si vuole creare il banco di bilancia in caso non esista con il dato codice</param>
    ''' <returns>codice del banco di bilancia, se non esiste e MakeItem è TRUE allora un nuovo banco 
    ''' di bilancia verrà creato e inserito nello storage, in caso di MakeItem è FALSE e il 
    ''' record non viene trovato allora -1 verrà ritornato.</returns>
    Public Function GetItemID(ByVal Numero As Byte, Optional ByVal MakeItem As Boolean = False) As Integer
        Dim retData As Object
        Dim strSQL As String
        Dim Res As Integer

        strSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", "IDBancoBilancia", TBNAME_DATA_MAIN, "Numero", Numero)
        retData = _MSSqlServer.ExecuteScalar(strSQL, _DBConn)
        ' ExecuteScalar yields Nothing when no row matches and DBNull when the column is null;
        ' both map to -1. If several rows share the Numero, the ID of the first row returned is
        ' used.
        Res = If((retData Is Nothing OrElse IsDBNull(retData)), -1, CInt(retData))
        If Res = -1 Then
            If MakeItem Then
                Dim Tmp As New BancoBilancia
                Tmp.SetDefault()
                Tmp.Numero = Numero
                ' The generated description is the number appended to a fixed word, so Numero 7
                ' gives "Banco 7". CheckItem is not called on this path.
                Tmp.Descrizione = "Banco " & Numero
                AddItem(Tmp)
                ' AddItem takes Tmp ByRef and writes the new identity into it, so the ID read here
                ' is the one the insert procedure returned.
                Res = Tmp.ID
            End If
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Ritorna le informazioni di un banco di bilancia
    ''' </summary>
    ''' <param name="IDBancoBilancia">codice di riferimento del banco di bilancia</param>
    ''' <returns>banco di bilancia</returns>
    Public Function GetItem(ByVal IDBancoBilancia As Integer) As BancoBilancia
        Dim res As BancoBilancia
        Dim dbReader As SqlDataReader
        Dim strSQL As String

        strSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", TBNAME_DATA_MAIN, VIEW_ID_FIELD_NAME, IDBancoBilancia)
        dbReader = _MSSqlServer.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

        res = New BancoBilancia
        res.SetDefault()
        ' When no row matches, the defaults stay in place and the result carries ID -1, which
        ' callers can test.
        If dbReader.Read Then
            res.ID = CInt(dbReader.Item("IDBancoBilancia"))
            res.Numero = CByte(dbReader.Item("Numero"))
            res.Descrizione = dbReader.Item("Descrizione").ToString
            res.PrefissoEANSingleTicket = dbReader.Item("PrefissoEANSingleTicket").ToString
            res.Nota = dbReader.Item("Nota").ToString
            res.TimeStamp = dbReader.Item("TimeStampCol")
        End If
        ' The reader is closed before returning, so the connection shared through _DBConn is free
        ' for the next command.
        dbReader.Close()
        Return res
    End Function

    Public Sub AddItem(ByRef Item As BancoBilancia)
        Dim objParam As SqlDBStoredProc
        ' The two extra names identify the output parameters, which come back afterwards as
        ' TimeStampFieldValue and IDFieldValue. ParamNames and ParamValues are parallel arrays
        ' whose positions must match. Nothing and -1 are only initial values for the two outputs.
        objParam = New SqlDBStoredProc("uspInsBancoBilancia", "@TimeStampCol", "@IDBancoBilancia")
        With objParam
            .ParamNames = New String() {
                "@Numero",
                "@Descrizione",
                "@PrefissoEANSingleTicket",
                "@Nota",
                "@TimeStampCol",
                "@IDBancoBilancia"}
            .ParamValues = New Object() {
                Item.Numero,
                Item.Descrizione,
                Item.PrefissoEANSingleTicket,
                Item.Nota,
                Nothing,
                -1}
        End With
        _MSSqlServer.ExecStoredProcedure(objParam, _DBConn, ReturnValueType.None, 360)
        ' Item is ByRef so the caller's structure receives the new ID and TimeStamp; a later
        ' UpdItem or DelItem needs both.
        Item.ID = CInt(objParam.IDFieldValue)
        Item.TimeStamp = objParam.TimeStampFieldValue
		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DATABASE, $"Insert Banco Bilancia: '{Item.Numero} - {Item.Descrizione}'", Nothing, Nothing)
	End Sub

    Public Sub UpdItem(ByRef Item As BancoBilancia)
        Dim objParam As SqlDBStoredProc
        ' No identity output here, only the new TimeStamp.
        objParam = New SqlDBStoredProc("uspUpdBancoBilancia", "@TimeStampCol", Nothing)
        With objParam
            .ParamNames = New String() {
                "@IDBancoBilancia",
                "@Numero",
                "@Descrizione",
                "@PrefissoEANSingleTicket",
                "@Nota",
                "@OriginalTimeStampCol",
                "@TimeStampCol"}
            ' The caller's current TimeStamp is sent as @OriginalTimeStampCol, so the item must
            ' come from GetItem, AddItem or a previous UpdItem.
            .ParamValues = New Object() {
                Item.ID,
                Item.Numero,
                Item.Descrizione,
                Item.PrefissoEANSingleTicket,
                Item.Nota,
                Item.TimeStamp,
                Nothing}
        End With
        _MSSqlServer.ExecStoredProcedure(objParam, _DBConn, ReturnValueType.None, 360)
        ' The new TimeStamp replaces the old one; reusing the old value on a later call would send
        ' a stale timestamp.
        Item.TimeStamp = objParam.TimeStampFieldValue
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DATABASE, $"Update Banco Bilancia: '{Item.Numero} - {Item.Descrizione}'", Nothing, Nothing)
	End Sub

    Public Sub DelItem(ByRef Item As BancoBilancia)
        Dim objParam As SqlDBStoredProc
        ' No outputs are requested and Item is not modified; its ID and TimeStamp are only sent to
        ' the procedure.
        objParam = New SqlDBStoredProc("uspDelBancoBilancia", Nothing, Nothing)
        With objParam
            .ParamNames = New String() {
                "@IDBancoBilancia",
                "@TimeStampCol"}
            .ParamValues = New Object() {
                Item.ID,
                Item.TimeStamp}
        End With
        _MSSqlServer.ExecStoredProcedure(objParam, _DBConn, ReturnValueType.None, 360)
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DATABASE, $"Delete Banco Bilancia: '{Item.Numero} - {Item.Descrizione}'", Nothing, Nothing)
	End Sub

    ''' <summary>
    ''' Controlla che i dati del banco di bilanica siano corretti prima di inserirlo nello storage
    ''' </summary>
    Public Function CheckItem(ByRef Item As BancoBilancia) As CheckItemResult
        ' Numero is a Byte, so 0 serves as "not set". The uniqueness query runs only for a
        ' non-zero number, and the description is checked last.
        If Item.Numero = 0 Then
            Return CheckItemResult.NumeroObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Numero, Item.ID) Then
            Return CheckItemResult.NumeroNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If
    End Function

#End Region

#Region "New"

    Public Sub New(ByVal DBParams As DBParams)
        ' Gives the base class the table, view and ID field names, plus the ID field list it
        ' receives as its last argument.
        MyBase.New(DBParams, TBNAME_DATA_MAIN, VIEW_NAME_DATA_MAIN, VIEW_ID_FIELD_NAME, {"IDBancoBilancia"})
    End Sub

#End Region

End Class
