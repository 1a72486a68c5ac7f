Imports Sydadex.DB.SqlServer.MSSqlServer


Public Class OperatoriRegCassa
	Inherits AnagBaseItemWithIntIDAndStrCode

	''' <summary>
	''' Returns True when no other operator of the same point of sale already uses the trimmed code.
	''' ItemID -1 means the item is new, so no row is excluded from the count.
	''' </summary>
	Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Int32, ByVal IDPV As Int32) As Boolean

		Dim sSQL As String

		' Example: Codice " AB ", ItemID 7 and IDPV 3 give WHERE IDOperatoreRegCassa <> 7 AND IDPV
		' = 3 AND Codice = 'AB', so the row being edited does not count against itself. Single
		' quotes in the code are doubled to keep the literal intact.
		sSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE {1}{2} = {3} AND {4} = '{5}'", _
																"RegistratoreCassa_Operatore", _
																If(ItemID = -1, String.Empty, String.Format("{0} <> {1} AND ", "IDOperatoreRegCassa", ItemID)), _
																"IDPV", _
																IDPV, _
																"Codice", _
																Codice.Trim().Replace("'", "''"))

		Return CInt(_MSSqlServer.ExecuteScalar(sSQL, _DBConn)) = 0

	End Function

	Public Sub AddItem(ByRef Item As OperatoreRegCassa)

		Dim SPDB As SqlDBStoredProc

		' The second and third arguments name the timestamp and ID parameters, whose values are
		' read back from TimeStampFieldValue and IDFieldValue once the procedure has run.
		SPDB = New SqlDBStoredProc("uspInsRegistratoreCassaOperatore", "@TimeStampCol", "@IDOperatoreRegCassa")

		With Item
			SPDB.ParamNames = New String() _
				{"@IDPV", "@FLAbilitato", "@Codice", "@Password", "@Descrizione", "@CodAbilitazioni", "@CodRapporti", _
				 "@PrelievoMax", "@PrelievoMin", "@VersamentoMax", "@VersamentoMin", "@ResoMax", "@ResoMin", "@Nota", _
				 "@TimeStampCol", "@IDOperatoreRegCassa"}
			' Values match ParamNames by position, so a new parameter must go at the same index in
			' both arrays. The flag enums are sent as decimal text, so Vendita Or Sconti becomes
			' "5". The trailing Nothing and -1 only fill the output slots.
			SPDB.ParamValues = New Object() _
				{.IDPV, .FLAbilitato, .Codice, [Shared].Stringhe.Encode(.Password, "<ENCODING_KEY>"), .Descrizione, .CodAbilitazioni.ToString("D"), .CodRapporti.ToString("D"), _
				 .PrelievoMax, .PrelievoMin, .VersamentoMax, .VersamentoMin, .ResoMax, .ResoMin, .Nota, _
				 Nothing, -1}
		End With

		_MSSqlServer.ExecStoredProcedure(SPDB, _DBConn, ReturnValueType.None, 360)

		' Item is a structure passed ByRef, so these assignments are what hand the new ID and
		' timestamp back to the caller.
		Item.ID = SPDB.IDFieldValue
		Item.TimeStamp = SPDB.TimeStampFieldValue

		' The array is copied before masking, so the password is hidden in the log without
		' touching SPDB. Index 3 is @Password here, while in UpdItem it is 4 because
		' @IDOperatoreRegCassa comes first.
		Dim LogValues As Object() = CType(SPDB.ParamValues.Clone(), Object())
		LogValues(3) = "***"

		[Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Default, "OperatoriRegCassa AddItem", SPDB.ParamNames, LogValues, Nothing)

	End Sub

	Public Sub UpdItem(ByRef Item As OperatoreRegCassa)

		Dim SPDB As SqlDBStoredProc

		' There is no ID output here because the item keeps its ID, and only the new timestamp is
		' read back.
		SPDB = New SqlDBStoredProc("uspUpdRegistratoreCassaOperatore", "@TimeStampCol", Nothing)

		With Item
			SPDB.ParamNames = New String() _
				{"@IDOperatoreRegCassa", "@IDPV", "@FLAbilitato", "@Codice", "@Password", "@Descrizione", "@CodAbilitazioni", "@CodRapporti", _
				 "@PrelievoMax", "@PrelievoMin", "@VersamentoMax", "@VersamentoMin", "@ResoMax", "@ResoMin", "@Nota", _
				 "@OriginalTimeStampCol", "@TimeStampCol"}
			' The timestamp the item was loaded or last saved with goes in as
			' @OriginalTimeStampCol, so Item.TimeStamp must be current before this call.
			SPDB.ParamValues = New Object() _
				{.ID, .IDPV, .FLAbilitato, .Codice, [Shared].Stringhe.Encode(.Password, "<ENCODING_KEY>"), .Descrizione, .CodAbilitazioni.ToString("D"), .CodRapporti.ToString("D"), _
				 .PrelievoMax, .PrelievoMin, .VersamentoMax, .VersamentoMin, .ResoMax, .ResoMin, .Nota, _
				 .TimeStamp, Nothing}
		End With

		_MSSqlServer.ExecStoredProcedure(SPDB, _DBConn, ReturnValueType.None, 360)

		' The timestamp is refreshed so that a later UpdItem or DelItem on the same item sends the
		' value the row now has.
		Item.TimeStamp = SPDB.TimeStampFieldValue

		Dim LogValues As Object() = CType(SPDB.ParamValues.Clone(), Object())
		LogValues(4) = "***"

		[Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Default, "OperatoriRegCassa UpdItem", SPDB.ParamNames, LogValues, Nothing)

	End Sub

	Public Sub DelItem(ByRef Item As OperatoreRegCassa)

		Dim SPDB As SqlDBStoredProc

		SPDB = New SqlDBStoredProc("uspDelRegistratoreCassaOperatore", Nothing, Nothing)
		SPDB.ParamNames = New String() {"@IDOperatoreRegCassa", "@TimeStampCol"}
		' Item.TimeStamp must come from the latest load or save, because it is passed along with
		' the ID.
		SPDB.ParamValues = New Object() {Item.ID, Item.TimeStamp}

		_MSSqlServer.ExecStoredProcedure(SPDB, _DBConn, ReturnValueType.None, 360)

		' No masking is needed here because no password is among the logged values.
		[Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Default, "OperatoriRegCassa DelItem", SPDB.ParamNames, SPDB.ParamValues, Nothing)

	End Sub

	Public Overloads Function GetItemID(ByVal Codice As String, ByVal IDPV As Integer, Optional MakeItem As Boolean = False) As Int32

		Dim sSQL As String, obj As Object, vRet As Int32

		' Codes longer than 10 characters are cut before both lookup and creation, so
		' "OPERATORE01" is searched and stored as "OPERATORE0".
		If Codice.Length > 10 Then Codice = Codice.Substring(0, 10)

		sSQL = String.Format("SELECT {0} FROM {1} WHERE IDPV = {2} AND Codice = '{3}'", _
																"IDOperatoreRegCassa", "RegistratoreCassa_Operatore", _
																IDPV, Codice.Trim().Replace("'", "''"))

		obj = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)

		' -1 stands for no matching row, whether the query returned nothing or NULL.
		vRet = If(obj Is Nothing OrElse IsDBNull(obj), -1, CInt(obj))

		If vRet = -1 Then

			' With MakeItem, the missing operator is created with the SetDefault values (enabled,
			' Vendita rights, 99999999.99 upper limits, empty password) and its new ID is
			' returned. Without it, the caller gets -1.
			If MakeItem Then

				Dim Item As OperatoreRegCassa

				Item.SetDefault()
				Item.IDPV = IDPV
				Item.Codice = Codice.Trim
				Item.Descrizione = String.Format("Operatore {0}", Codice)

				AddItem(Item)

				vRet = Item.ID

			End If

		End If

		Return vRet

	End Function

	''' <summary>
	''' Resolves the point of sale code to its IDPV first, taking the first match, then delegates.
	''' An unknown point of sale code yields IDPV -1, which is passed on unchanged.
	''' </summary>
	Public Overloads Function GetItemID(ByVal Codice As String, ByVal CodicePV As String, Optional MakeItem As Boolean = False) As Int32

		Dim sSQL As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", _
																			"IDPV", "PuntoVendita", _
																			"Codice", CodicePV.Trim().Replace("'", "''"))

		Dim obj As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)

		Return GetItemID(Codice, If(obj Is Nothing OrElse IsDBNull(obj), -1, CInt(obj)), MakeItem)

	End Function

	Public Overloads Function GetItem(ByVal CodiceOperatore As String, ByVal CodicePV As String, ByVal Password As String) As OperatoreRegCassa

		GetItem = GetItem(GetItemID(CodiceOperatore, CodicePV, False))

		' Acts as a credential check. If the operator exists but its decoded stored password
		' differs from the one given (case-sensitive), the whole item is reset, so the caller sees
		' ID -1 just as for an unknown code.
		If GetItem.ID <> -1 AndAlso Not GetItem.Password.Equals(Password) Then GetItem.SetDefault()

	End Function

	Public Overloads Function GetItem(ByVal IDOperatoreRegCassa As Int32) As OperatoreRegCassa

		Dim sSQL As String

		sSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
													"RegistratoreCassa_Operatore", _
													"IDOperatoreRegCassa", IDOperatoreRegCassa)

		With _MSSqlServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)

			' Defaults are set before reading, so an ID with no row returns an item with ID -1.
			GetItem.SetDefault()

			Try
				If .Read Then

					GetItem.ID = .Item("IDOperatoreRegCassa")
					GetItem.IDPV = .Item("IDPV")
					GetItem.FLAbilitato = .Item("FLAbilitato")
					GetItem.Codice = .Item("Codice").ToString()
					' Stored passwords are encoded with the same key that AddItem and UpdItem use,
					' so the caller receives the decoded text.
					GetItem.Password = [Shared].Stringhe.Decode(.Item("Password").ToString, "<ENCODING_KEY>")
					GetItem.Descrizione = .Item("Descrizione").ToString()
					' CLng accepts the stored value both as a number and as the decimal text
					' AddItem writes, before the cast back to the flag enum.
					GetItem.CodAbilitazioni = CType(CLng(.Item("CodAbilitazioni")), Abilitazioni)
					GetItem.CodRapporti = CType(CLng(.Item("CodRapporti")), Rapporti)
					GetItem.PrelievoMax = .Item("PrelievoMax")
					GetItem.PrelievoMin = .Item("PrelievoMin")
					GetItem.VersamentoMax = .Item("VersamentoMax")
					GetItem.VersamentoMin = .Item("VersamentoMin")
					GetItem.ResoMax = .Item("ResoMax")
					GetItem.ResoMin = .Item("ResoMin")
					GetItem.Nota = .Item("Nota").ToString()
					GetItem.TimeStamp = .Item("TimeStampCol")

				End If
			Finally
				' Closing in Finally releases the reader even when a column conversion throws.
				.Close()
			End Try

		End With

	End Function

	''' <summary>
	''' Checks run in this order and the first failure is returned, so the uniqueness query runs
	''' only once a code is present. An item with both an empty code and an empty description
	''' reports CodiceObbligatorio.
	''' </summary>
	Public Function CheckItem(ByRef Item As OperatoreRegCassa) As CheckItemResult

		If String.IsNullOrEmpty(Item.Codice) Then

			Return CheckItemResult.CodiceObbligatorio

		ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID, Item.IDPV) Then

			Return CheckItemResult.CodiceNonUnivoco

		ElseIf String.IsNullOrEmpty(Item.Descrizione) Then

			Return CheckItemResult.DescrizioneObbligatoria

		Else

			Return CheckItemResult.OK

		End If

	End Function

	Public Sub New(DBParams As DBParams)

		MyBase.New(DBParams, _
								"RegistratoreCassa_Operatore", _
								"viewRegistratoreCassa_Operatore", _
								"IDOperatoreRegCassa", "Codice", _
								New String() {"IDOperatoreRegCassa"})

	End Sub

	''' <summary>
	''' Being a structure, it is copied on assignment, which is why the save methods take it ByRef
	''' to return ID and TimeStamp.
	''' </summary>
	Public Structure OperatoreRegCassa
		Public ID As Integer
		Public IDPV As Integer
		Public FLAbilitato As Boolean
		Public Codice As String
		Public Password As String
		Public Descrizione As String
		Public CodAbilitazioni As Abilitazioni
		Public CodRapporti As Rapporti
		Public PrelievoMax As Decimal
		Public PrelievoMin As Decimal
		Public VersamentoMax As Decimal
		Public VersamentoMin As Decimal
		Public ResoMax As Decimal
		Public ResoMin As Decimal
		Public Nota As String
		Public TimeStamp As Object

		''' <summary>
		''' ID -1 marks an operator that is not yet saved or was not found, which callers of
		''' GetItemID and GetItem test for.
		''' </summary>
		Public Sub SetDefault()
			ID = -1
			IDPV = -1
			FLAbilitato = True
			Codice = String.Empty
			Password = String.Empty
			Descrizione = String.Empty
			CodAbilitazioni = Abilitazioni.Vendita
			CodRapporti = Rapporti.Nessuno
			PrelievoMax = 99999999.99D
			PrelievoMin = 0D
			VersamentoMax = 99999999.99D
			VersamentoMin = 0D
			ResoMax = 99999999.99D
			ResoMin = 0D
			Nota = String.Empty
			TimeStamp = Nothing
		End Sub
	End Structure

	''' <summary>
	''' Values are powers of two so that rights combine with Or. For example, Vendita Or
	''' AperturaCassetto = 3, which is the number stored.
	''' </summary>
	<Flags()> _
	Public Enum Abilitazioni As Long
		Nessuna = 0
		Vendita = 1
		AperturaCassetto = 2
		Sconti = 4
		Maggiorazioni = 8
		AnnulloScontrino = 16
		Correzione = 32
		SospensioneScontrino = 64
	End Enum

	Public Enum CheckItemResult
		OK = 0
		CodiceObbligatorio = 1
		CodiceNonUnivoco = 2
		DescrizioneObbligatoria = 3
	End Enum

	''' <summary>
	''' Only the empty value is declared, so CodRapporti is 0 unless another number is cast in from
	''' the database.
	''' </summary>
	<Flags()> _
	Public Enum Rapporti As Long
		Nessuno = 0
	End Enum

End Class
