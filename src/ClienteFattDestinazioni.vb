' Reads and writes billing-customer destinations. GetItem reads from the view
' viewClienteFatturazione_Destinazioni, while AddItem, UpdItem and DelItem call stored procedures.
' As in BanchiBilancia, AddItem and UpdItem write the returned TimeStamp back into the caller's
' structure, and that TimeStamp must be passed to later updates or deletes. PortaleB2B_Password is
' held decoded in the structure: it is encoded with Stringhe.Encode on every write and decoded
' with Stringhe.Decode on read. CheckItem requires a complete address and allows each IDPV on at
' most one destination.
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient
Imports Sydadex.Shared

Public Class ClienteFattDestinazioni
	Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Constants"

    Private Const TBNAME_DATA_MAIN As String = "ClienteFatturazione_Destinazioni"
    Private Const VIEW_NAME_DATA_MAIN As String = "viewClienteFatturazione_Destinazioni"
    Private Const VIEW_ID_FIELD_NAME As String = "IDClienteFattDest"
    Private Const VIEW_COD_FIELD_NAME As String = "Codice"

#End Region

#Region "Structures"

    ''' <summary>
    ''' The attribute allows the structure to be serialized with the .NET serialization mechanisms
    ''' that honour it.
    ''' </summary>
    <Serializable>
	Public Structure ClienteFattDestinazione
		Dim ID As Integer
		Dim IDClienteFatt As Integer
		Dim Codice As String
		Dim Descrizione As String
		Dim Citta As String
		Dim CAP As String
		Dim SiglaProv As String
		Dim Indirizzo As String
        Dim IDNazione As Integer
		Dim Telefono As String
		Dim IndirizzoEmail As String
		Dim RagioneSociale As String
		''' <summary>
		''' Holds the decoded value; the encoded form exists only in the database and in the
		''' parameter array.
		''' </summary>
		Dim PortaleB2B_Password As String
		Dim IDPV As Integer
		Dim InfoExport As String
		Dim Nota As String
		Dim TimeStamp As Object
        ''' <summary>
        ''' Filled only from the view in GetItem; AddItem and UpdItem do not send it, so changing it
        ''' has no effect on storage.
        ''' </summary>
        Dim IndirizzoCompleto As String

		Public Sub SetDefault()
			ID = -1
			IDClienteFatt = -1
			Codice = String.Empty
			Descrizione = String.Empty
			Citta = String.Empty
			CAP = String.Empty
			SiglaProv = String.Empty
            Indirizzo = String.Empty
            ' -1 means no nation, and CheckItem rejects it.
            IDNazione = -1
            Telefono = String.Empty
			IndirizzoEmail = String.Empty
			RagioneSociale = String.Empty
			PortaleB2B_Password = String.Empty
            ' -1 means no IDPV association, and CheckItem skips the uniqueness query for it.
            IDPV = -1
			InfoExport = String.Empty
			Nota = String.Empty
			TimeStamp = Nothing
            IndirizzoCompleto = String.Empty
		End Sub
	End Structure

	Public Enum ClienteFattDestinazione_CheckItemResult
		OK
		IndirizzoSedeNonCorretto
		IDPVGiaAssociato
	End Enum

#End Region

#Region "Private Properties"

    ''' <summary>
    ''' Controlla che IDPV NON sia già associato a un'altra destinazione
    ''' </summary>
    ''' <param name="ID">id della destinazione cliente (-1 se nuovo)</param>
    ''' <param name="IDPV">id del punto vendita</param>
    ''' <returns>TRUE se il PV non è già associato, altrimenti FALSE</returns>
    Private Function CheckIDPV(ByVal ID As Integer, ByVal IDPV As Integer) As Boolean
        Dim strSQL As String
        ' With ID -1 the suffix is empty. For example, IDPV 12 gives "... WHERE IDPV = 12". With
        ' ID 40 the same IDPV gives "... WHERE IDPV = 12 AND IDClienteFattDest <> 40", so a stored
        ' destination does not conflict with its own row.
        strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = {2}{3}",
                               "ClienteFatturazione_Destinazioni",
                               "IDPV",
                               IDPV,
                               If(ID = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDClienteFattDest", ID)))

        Return (CInt(_MSSqlServer.ExecuteScalar(strSQL, _DBConn)) = 0)
    End Function

#End Region

#Region "Public Methods"

    Public Function GetItemIDByIDPV(ByVal IDPV As Integer) As Integer
        Dim retData As Object
        Dim strSQL As String
        Dim Res As Integer

        strSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3}",
                               "IDClienteFattDest",
                               "ClienteFatturazione_Destinazioni",
                               "IDPV",
                               IDPV)
        retData = _MSSqlServer.ExecuteScalar(strSQL, _DBConn)
        ' Nothing, meaning no matching row, becomes -1. If several rows had the IDPV, the first
        ' returned row's ID would be used.
        If retData IsNot Nothing Then
            Res = CInt(retData)
        Else
            Res = -1
        End If
        Return Res
    End Function

    Public Function GetItem(ByVal IDClienteFattDest As Integer) As ClienteFattDestinazione
        Dim res As ClienteFattDestinazione
        Dim dbReader As SqlDataReader
        Dim strSQL As String

        ' Reading from the view rather than the table also provides IndirizzoCompleto.
        strSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", VIEW_NAME_DATA_MAIN, VIEW_ID_FIELD_NAME, IDClienteFattDest)
        dbReader = _MSSqlServer.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

        res = New ClienteFattDestinazione
        res.SetDefault()
        If dbReader.Read Then
            res.ID = CInt(dbReader.Item("IDClienteFattDest"))
            res.IDClienteFatt = CInt(dbReader.Item("IDClienteFatt"))
            res.Codice = dbReader.Item("Codice").ToString
            res.Descrizione = dbReader.Item("Descrizione").ToString
            res.Citta = dbReader.Item("Citta").ToString
            res.CAP = dbReader.Item("CAP").ToString
            res.SiglaProv = dbReader.Item("SiglaProv").ToString
            res.Indirizzo = dbReader.Item("Indirizzo").ToString
            res.IDNazione = CInt(dbReader.Item("IDNazione"))
            res.Telefono = dbReader.Item("Telefono").ToString
            res.IndirizzoEmail = dbReader.Item("IndirizzoEmail").ToString
            res.RagioneSociale = dbReader.Item("RagioneSociale").ToString
            ' Decoding must use the same key that AddItem and UpdItem pass to Stringhe.Encode;
            ' otherwise the password read back will not match what was stored.
            res.PortaleB2B_Password = Stringhe.Decode(dbReader.Item("PortaleB2B_Password").ToString, "<ENCODING_KEY>")
            res.IDPV = CInt(dbReader.Item("IDPV"))
            res.InfoExport = dbReader.Item("InfoExport").ToString
            res.Nota = dbReader.Item("Nota").ToString
            res.TimeStamp = dbReader.Item("TimeStampCol")
            res.IndirizzoCompleto = dbReader.Item("IndirizzoCompleto").ToString
        End If
        dbReader.Close()
        Return res
    End Function

    Public Sub AddItem(ByRef Item As ClienteFattDestinazione)
        Dim objParam As SqlDBStoredProc
		objParam = New SqlDBStoredProc("uspInsClienteFattDestinazione", "@TimeStampCol", "@IDClienteFattDest")
        With objParam
            .ParamNames = New String() {
				"@IDClienteFatt",
				"@Codice",
				"@Descrizione",
				"@Citta",
				"@CAP",
				"@SiglaProv",
                "@Indirizzo",
                "@IDNazione",
                "@Telefono",
				"@IndirizzoEmail",
				"@RagioneSociale",
				"@PortaleB2B_Password",
                "@IDPV",
				"@InfoExport",
				"@Nota",
				"@TimeStampCol",
				"@IDClienteFattDest"}
            ' The order must match ParamNames position by position. Only the parameter value is
            ' encoded, and Item keeps the plain password.
            .ParamValues = New Object() {
				Item.IDClienteFatt,
				Item.Codice,
				Item.Descrizione,
				Item.Citta,
				Item.CAP,
				Item.SiglaProv,
                Item.Indirizzo,
                Item.IDNazione,
                Item.Telefono,
				Item.IndirizzoEmail,
				Item.RagioneSociale,
				Stringhe.Encode(Item.PortaleB2B_Password, "<ENCODING_KEY>"),
                Item.IDPV,
				Item.InfoExport,
				Item.Nota,
				Nothing,
				-1}
        End With
        _MSSqlServer.ExecStoredProcedure(objParam, _DBConn, ReturnValueType.None, 360)
        ' The identity and TimeStamp outputs are copied into the caller's ByRef structure.
        Item.ID = CInt(objParam.IDFieldValue)
		Item.TimeStamp = objParam.TimeStampFieldValue
		' Logs the procedure name together with the full parameter name and value arrays, not a
		' text summary.
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DATABASE, "ClienteFattDestinazioni AddItem", objParam.ParamNames, objParam.ParamValues, Nothing)
	End Sub

    Public Sub UpdItem(ByRef Item As ClienteFattDestinazione)
        Dim objParam As SqlDBStoredProc
        objParam = New SqlDBStoredProc("uspUpdClienteFattDestinazione", "@TimeStampCol", Nothing)
        With objParam
            .ParamNames = New String() {
				"@IDClienteFattDest",
				"@IDClienteFatt",
				"@Codice",
				"@Descrizione",
				"@Citta",
				"@CAP",
				"@SiglaProv",
                "@Indirizzo",
                "@IDNazione",
                "@Telefono",
                "@IndirizzoEmail",
				"@RagioneSociale",
				"@PortaleB2B_Password",
                "@IDPV",
				"@InfoExport",
				"@Nota",
				"@OriginalTimeStampCol",
				"@TimeStampCol"}
            ' Item.TimeStamp goes to @OriginalTimeStampCol; the last entry is the output slot for
            ' the new timestamp.
            .ParamValues = New Object() {
				Item.ID,
				Item.IDClienteFatt,
				Item.Codice,
				Item.Descrizione,
				Item.Citta,
				Item.CAP,
				Item.SiglaProv,
				Item.Indirizzo,
                Item.IDNazione,
                Item.Telefono,
				Item.IndirizzoEmail,
				Item.RagioneSociale,
				Stringhe.Encode(Item.PortaleB2B_Password, "<ENCODING_KEY>"),
                Item.IDPV,
				Item.InfoExport,
				Item.Nota,
				Item.TimeStamp,
				Nothing}
        End With
        _MSSqlServer.ExecStoredProcedure(objParam, _DBConn, ReturnValueType.None, 360)
		' The caller must use this refreshed TimeStamp for any later update or delete.
		Item.TimeStamp = objParam.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DATABASE, "ClienteFattDestinazioni UpdItem", objParam.ParamNames, objParam.ParamValues, Nothing)
	End Sub

    Public Sub DelItem(ByRef Item As ClienteFattDestinazione)
        Dim objParam As SqlDBStoredProc
        objParam = New SqlDBStoredProc("uspDelClienteFattDestinazione", Nothing, Nothing)
        With objParam
            .ParamNames = New String() {"@IDClienteFattDest", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With
        ' Item is neither changed nor cleared after deletion; its ID and TimeStamp are only sent
        ' to the procedure.
        _MSSqlServer.ExecStoredProcedure(objParam, _DBConn, ReturnValueType.None, 360)
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DATABASE, "ClienteFattDestinazioni DelItem", objParam.ParamNames, objParam.ParamValues, Nothing)
	End Sub

    ''' <summary>
    ''' Controlla che i dati del cliente destinazione siano corretti prima di inserirlo nello storage
    ''' </summary>
    Public Function CheckItem(ByRef Item As ClienteFattDestinazione) As ClienteFattDestinazione_CheckItemResult
        ' Any missing address part, or IDNazione -1, returns the same IndirizzoSedeNonCorretto
        ' result, so callers cannot tell which field is missing. The IDPV query runs only after
        ' the address passes.
        If String.IsNullOrEmpty(Item.Citta) Then
            Return ClienteFattDestinazione_CheckItemResult.IndirizzoSedeNonCorretto
        ElseIf String.IsNullOrEmpty(Item.CAP) Then
            Return ClienteFattDestinazione_CheckItemResult.IndirizzoSedeNonCorretto
        ElseIf String.IsNullOrEmpty(Item.SiglaProv) Then
            Return ClienteFattDestinazione_CheckItemResult.IndirizzoSedeNonCorretto
        ElseIf String.IsNullOrEmpty(Item.Indirizzo) Then
            Return ClienteFattDestinazione_CheckItemResult.IndirizzoSedeNonCorretto
        ElseIf Item.IDNazione = -1 Then
            Return ClienteFattDestinazione_CheckItemResult.IndirizzoSedeNonCorretto
        ElseIf Item.IDPV <> -1 AndAlso Not CheckIDPV(Item.ID, Item.IDPV) Then
            Return ClienteFattDestinazione_CheckItemResult.IDPVGiaAssociato
        Else
            Return ClienteFattDestinazione_CheckItemResult.OK
        End If
    End Function

#End Region

#Region "New"

	Public Sub New(ByVal DBParams As DBParams)
		' Supplies the table, the view, the ID field and the Codice field, which the base class
		' uses.
		MyBase.New(DBParams, TBNAME_DATA_MAIN, VIEW_NAME_DATA_MAIN, VIEW_ID_FIELD_NAME, VIEW_COD_FIELD_NAME, {"IDClienteFattDest"})
	End Sub

#End Region

End Class
