' Reads, inserts, updates, deletes and validates bank account rows of the ContoCorrente table,
' carrying each row in the ContoCorrente structure. GetItem reads one row with a direct query.
' AddItem, UpdItem and DelItem each fill parallel name and value arrays for a stored procedure,
' then log those arrays. The row timestamp travels with the structure: AddItem and UpdItem write
' the returned value back into the caller's item, and UpdItem and DelItem later send it back. Each
' change should therefore start from the item the previous call returned.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class ContiCorrente
	Inherits AnagBaseItemWithIntIDAndStrCode

	Public Structure ContoCorrente
		Public ID As Integer
		Public Codice As String
		Public Descrizione As String
		Public IBAN As String
		Public ABI As String
		Public CAB As String
		Public Conto As String
		Public Nota As String
		Public TimeStamp As Object
		''' <summary>
		''' Puts every field in its empty state. ID -1 marks an item with no row behind it, which is
		''' what GetItem returns when nothing matches.
		''' </summary>
		Public Sub SetDefault()
			ID = -1
			Codice = String.Empty
			Descrizione = String.Empty
			IBAN = String.Empty
			ABI = String.Empty
			CAB = String.Empty
			Conto = String.Empty
			Nota = String.Empty
			TimeStamp = Nothing
		End Sub
	End Structure

	Public Function GetItem(IDContoCorrente As Integer) As Anag.ContiCorrente.ContoCorrente
		Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "ContoCorrente", "IDContoCorrente", IDContoCorrente)
		Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLQuery, _DBConn, Data.CommandBehavior.SingleResult, 360)
		' Assigning Nothing to a structure only zeroes its fields, so SetDefault must follow to
		' get ID -1 and empty strings instead of 0 and Nothing.
		Dim Item As Anag.ContiCorrente.ContoCorrente = Nothing
		Item.SetDefault()
		If dr.Read = True Then
			Item.ID = dr("IDContoCorrente")
			Item.Codice = dr("Codice").ToString
			Item.Descrizione = dr("Descrizione").ToString
			Item.IBAN = dr("IBAN").ToString
			Item.ABI = dr("ABI").ToString
			Item.CAB = dr("CAB").ToString
			Item.Conto = dr("Conto").ToString
			Item.Nota = dr("Nota").ToString
			' Kept as an Object so the value can be passed back unchanged in UpdItem and DelItem.
			Item.TimeStamp = dr("TimeStampCol")
		End If
		dr.Close()
		Return Item
	End Function

	Public Sub AddItem(ByRef Item As Anag.ContiCorrente.ContoCorrente)

		' The second and third arguments name the parameters whose returned values are read
		' afterwards through TimeStampFieldValue and IDFieldValue.
		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsContoCorrente", "@TimeStampCol", "@IDContoCorrente")
		MyStoredProc.ParamNames = {"@Codice", "@Descrizione", "@IBAN", "@ABI", "@CAB", "@Conto", "@Nota", "@TimeStampCol", "@IDContoCorrente"}
		' Values match ParamNames by position. Nothing and -1 only fill the slots of the two
		' returned parameters.
		MyStoredProc.ParamValues = {Item.Codice, Item.Descrizione, Item.IBAN, Item.ABI, Item.CAB, Item.Conto, Item.Nota, Nothing, -1}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Item.ID = CType(MyStoredProc.IDFieldValue, Integer)
		Item.TimeStamp = MyStoredProc.TimeStampFieldValue
		' Logging runs only after the procedure returns, so a call that throws leaves no entry
		' here.
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "ContiCorrente AddItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub UpdItem(ByRef Item As Anag.ContiCorrente.ContoCorrente)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdContoCorrente", "@TimeStampCol", Nothing)
		MyStoredProc.ParamNames = {"@IDContoCorrente", "@Codice", "@Descrizione", "@IBAN", "@ABI", "@CAB", "@Conto", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
		' The item's current timestamp goes in as @OriginalTimeStampCol, while @TimeStampCol is
		' the slot for the new one read back below.
		MyStoredProc.ParamValues = {Item.ID, Item.Codice, Item.Descrizione, Item.IBAN, Item.ABI, Item.CAB, Item.Conto, Item.Nota, Item.TimeStamp, Nothing}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Item.TimeStamp = MyStoredProc.TimeStampFieldValue
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "ContiCorrente UpdItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub DelItem(ByRef Item As Anag.ContiCorrente.ContoCorrente)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelContoCorrente", Nothing, Nothing)
		MyStoredProc.ParamNames = {"@IDContoCorrente", "@TimeStampCol"}
		MyStoredProc.ParamValues = {Item.ID, Item.TimeStamp}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "ContiCorrente DelItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Enum CheckItemResult
		OK = 0
		CodiceObbligatorio = 1
		CodiceNonUnivoco = 2
		DescrizioneObbligatoria = 3
		IBANObbligatorio = 4
	End Enum
	Public Function CheckItem(ByRef Item As Anag.ContiCorrente.ContoCorrente, CodRequired As Boolean) As Anag.ContiCorrente.CheckItemResult

		' Checks run in order and the first failure is returned. When CodRequired is False, an
		' empty code still reaches the uniqueness check below.
		If CodRequired = True AndAlso String.IsNullOrEmpty(Item.Codice) = True Then Return Anag.ContiCorrente.CheckItemResult.CodiceObbligatorio
		If CheckUniqueItemCod(Item.Codice, Item.ID) = False Then Return Anag.ContiCorrente.CheckItemResult.CodiceNonUnivoco
		If String.IsNullOrEmpty(Item.Descrizione) = True Then Return Anag.ContiCorrente.CheckItemResult.DescrizioneObbligatoria
        If String.IsNullOrEmpty(Item.IBAN) = True Then Return Anag.ContiCorrente.CheckItemResult.IBANObbligatorio
        Return Anag.ContiCorrente.CheckItemResult.OK

	End Function

	Public Sub New(DBParams As DBParams)

		' Call the MyBase
		MyBase.New(DBParams, "ContoCorrente", "ContoCorrente", "IDContoCorrente", "Codice", {"IDContoCorrente"})

	End Sub

End Class
