' Keeps the store cash-register records in RegistratoreCassa. GetItemID finds a register by code
' within a store, and the overload that takes a store code first looks up the store and then calls
' the store-ID version. GetItem fills a RegCassa structure from viewRegistratoreCassa. AddItem,
' UpdItem and DelItem run stored procedures and write the returned ID and timestamp back into the
' ByRef item. CheckItem runs the field checks, and calls CheckUniqueItemCod to make sure a code is
' used only once in its store.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports System.Data.SqlClient
'------------------------------------------------------------------------------
'
'  RegsCassa
'
'  Gestione anagrafica Registratori di Cassa

'------------------------------------------------------------------------------
''' <summary>
''' Cash registers of each store. A register is found by its code together with its store ID, so the
''' same code can appear in different stores.
''' </summary>
Public Class RegsCassa
	Inherits AnagBaseItemWithIntIDAndStrCode

	'---------------------------------------------------------------------
	Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Integer, ByVal IDPV As Integer) As Boolean
		' Counts the other rows in the same store that have the trimmed code, with single quotes
		' doubled, and reports True when there are none. For example, ItemID 7, IDPV 3 and code "
		' A1 " build "SELECT COUNT(*) FROM RegistratoreCassa WHERE IDRegCassa <> 7 AND IDPV = 3
		' AND Codice = 'A1'". With ItemID -1 (a new item) the IDRegCassa filter is left out.
		Dim SQLSelect As String
		Dim NumItems As Integer

		'Count the number of items inthe table with the desired code
		'ID <> ItemID: this avoids a conflict error when verifying uniqueness of the code
		'for an already assigned item.
		SQLSelect = String.Format("SELECT COUNT(*) FROM {0} WHERE {1}{2} = {3} AND {4} = '{5}'", _
				"RegistratoreCassa", _
				If(ItemID = -1, String.Empty, String.Format("{0} <> {1} AND ", "IDRegCassa", ItemID)), _
				"IDPV", IDPV, _
				"Codice", Replace(Codice.Trim, "'", "''"))
		NumItems = _MSSqlServer.ExecuteScalar(SQLSelect, _DBConn)
		Return NumItems = 0
	End Function


	'------------------------------------------------------------------------------
	' Restituisce l'ID di un determinato Registratore di Cassa, individuato tramite 
	' - Codice del punto vendita, e
	' - Codice del registratore di cassa
	'------------------------------------------------------------------------------
	Public Function GetItemID(ByVal Codice As String, ByVal IDPV As Integer, Optional ByVal MakeItem As Boolean = False) As Integer
		Dim SQLCmd As String
		Dim obj As Object
		Dim ID As Integer

		' The code is matched exactly as passed, without trimming, and only inside the given
		' store, because the same code can appear in other stores.
		SQLCmd = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}' AND {4} = {5}", _
				 "IDRegCassa", "RegistratoreCassa", "Codice", Replace(Codice, "'", "''"), "IDPV", IDPV)
		obj = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

		' When no row is found the scalar is Nothing or DBNull, and -1 is returned. -1 is the same
		' "not saved" value that SetDefault uses.
		ID = If(obj Is Nothing OrElse IsDBNull(obj), -1, CType(obj, Integer))

		If ID = -1 AndAlso MakeItem Then
			' Create a default Registratore di Cassa
			Dim Item As RegCassa

			' Setting a Structure to Nothing zeroes all its fields. SetDefault then sets the -1
			' IDs and empty strings that a new record needs.
			Item = Nothing
			Item.SetDefault()

			Item.IDPV = IDPV
			Item.Codice = Codice.ToString()
			' Without a given description, the new register gets "Cassa " followed by the code,
			' for example "Cassa 05" for code "05".
			Item.Descrizione = String.Format("Cassa {0}", Codice)

			' AddItem takes the item ByRef and stores the new database ID in it, so ID must be
			' read only after this call.
			AddItem(Item)
			ID = Item.ID
		End If

		Return ID
	End Function

	' Wrapper
	Public Function GetItemID(ByVal Codice As String, ByVal CodicePV As String, Optional ByVal MakeItem As Boolean = False) As Integer
		' If the store code is not found, IDPV is -1 and no register is created. TOP 1 takes a
		' single store if the code occurs more than once.
		Dim SQLCmd As String
		Dim obj As Object
		Dim IDPV As Integer

		' The store code is not trimmed before the lookup, so it must match the stored Codice
		' exactly.
		SQLCmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", "IDPV", "PuntoVendita", "Codice", Replace(CodicePV, "'", "''"))
		obj = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

		IDPV = If(obj Is Nothing OrElse IsDBNull(obj), -1, CType(obj, Integer))

		Return GetItemID(Codice, IDPV, MakeItem AndAlso IDPV <> -1)
	End Function

	' Wrapper
	Public Function GetItem(ByVal Codice As String, ByVal CodicePV As String) As RegCassa
		' An unknown store or register gives ID -1. GetItem then finds no row and returns a
		' default item whose ID is -1.
		Return GetItem(GetItemID(Codice, CodicePV))
	End Function

	'---------------------------------------------------------------------
	Public Function GetItem(ByVal IDRegCassa As Integer) As RegCassa
		Dim SQLSelect As String
		Dim DRresult As SqlDataReader
		Dim Item As RegCassa

		SQLSelect = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewRegistratoreCassa", "IDRegCassa", IDRegCassa)
		DRresult = _MSSqlServer.ExecuteReader(SQLSelect, _DBConn, CommandBehavior.SingleResult, 360)

		' The item starts from defaults, so a missing row still returns a usable structure with ID
		' -1.
		Item = Nothing
		Item.SetDefault()

		Try
			' IDRegCassa selects a single row, so only the first Read is needed.
			If DRresult.Read Then
				'>>> Leggi Registratore di Cassa dal DB
				Item.ID = DRresult("IDRegCassa")
				Item.IDPV = DRresult("IDPV")
				' Calling ToString turns a NULL text column into an empty string. The fields
				' assigned directly below need non-NULL values to convert.
				Item.Codice = DRresult("Codice").ToString
				Item.Descrizione = DRresult("Descrizione").ToString

				' The numeric column is converted to the ModelloPrinter enum, matching the numeric
				' string that AddItem and UpdItem send.
				Item.CodModelloPrinter = DRresult("CodModelloPrinter")
				Item.CodSottoModelloPrinter = DRresult("CodSottoModelloPrinter")

				Item.FP_DeviceName = DRresult("FP_DeviceName").ToString
				Item.FP_ComPort = DRresult("FP_ComPort").ToString
				Item.FP_BaudRate = DRresult("FP_BaudRate")
				Item.FP_DataBits = DRresult("FP_DataBits")
				Item.FP_Parity = DRresult("FP_Parity")
				Item.FP_StopBits = DRresult("FP_StopBits")
				Item.FP_NumTransOnStart = DRresult("FP_NumTransOnStart")

				Item.TPTouch_RemoteCmdAddress = DRresult("TPTouch_RemoteCmdAddress").ToString
				Item.TPTouch_RemoteCmdPort = DRresult("TPTouch_RemoteCmdPort")
				Item.TPTouch_PathCartellaDati = DRresult("TPTouch_PathCartellaDati").ToString

				' The row's timestamp is kept as an Object so that UpdItem and DelItem can send it
				' back unchanged.
				Item.TimeStamp = DRresult("TimeStampCol")

				Item.IDClusterPrezzi = DRresult("IDClusterPrezzi")
			End If
		Finally
			' The reader is closed in Finally, so the connection is released even when a field
			' conversion throws.
			DRresult.Close()
		End Try

		Return Item
	End Function

	'--------------------------------------------------------------
	Public Sub AddItem(ByRef Item As RegCassa)
		'>>> Esequi la Stored Procedure per inserire il Registratore di Cassa in Anagrafica
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspInsRegistratoreCassa", "@TimeStampCol", "@IDRegCassa")

		'Parameters
		SPData.ParamNames = New String() {
			"@IDPV", "@Codice", "@Descrizione", _
			"@CodModelloPrinter", "@CodSottoModelloPrinter", _
			"@FP_ComPort", "@FP_BaudRate", "@FP_DataBits", "@FP_Parity", "@FP_StopBits", "@FP_NumTransOnStart", _
			"@TPTouch_PathCartellaDati", "@TPTouch_RemoteCmdAddress", "@TPTouch_RemoteCmdPort", _
			"@TimeStampCol", "@IDRegCassa"
		}

		' Values are matched to ParamNames by position, so both arrays must change together. The
		' enum is sent as its number through "D", for example CustomTike becomes "2". Nothing and
		' -1 fill the output slots that the constructor named as the timestamp and ID fields.
		SPData.ParamValues = New Object() {
			Item.IDPV, Item.Codice, Item.Descrizione, _
			Item.CodModelloPrinter.ToString("D"), Item.CodSottoModelloPrinter, _
			Item.FP_ComPort, Item.FP_BaudRate, Item.FP_DataBits, Item.FP_Parity, Item.FP_StopBits, Item.FP_NumTransOnStart, _
			Item.TPTouch_PathCartellaDati, Item.TPTouch_RemoteCmdAddress, Item.TPTouch_RemoteCmdPort, _
			Nothing, -1
		}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		' Copies the generated ID and the new timestamp back into the caller's item.
		Item.ID = CType(SPData.IDFieldValue, Integer)
		Item.TimeStamp = SPData.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RegsCassa AddItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'--------------------------------------------------------------
	Public Sub UpdItem(ByRef Item As RegCassa)
		'>>> Esequi la Stored Procedure per modificare il Registratore di Cassa in Anagrafica
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspUpdRegistratoreCassa", "@TimeStampCol")

		'Parameters
		SPData.ParamNames = New String() {
			"@IDRegCassa", "@IDPV", "@Codice", "@Descrizione", _
			"@CodModelloPrinter", "@CodSottoModelloPrinter", _
			"@FP_ComPort", "@FP_BaudRate", "@FP_DataBits", "@FP_Parity", "@FP_StopBits", "@FP_NumTransOnStart", _
			"@TPTouch_PathCartellaDati", "@TPTouch_RemoteCmdAddress", "@TPTouch_RemoteCmdPort", _
			"@OriginalTimeStampCol", "@TimeStampCol"
		}

		' The item's current TimeStamp goes to @OriginalTimeStampCol. The trailing Nothing fills
		' the @TimeStampCol output slot.
		SPData.ParamValues = New Object() {
			Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, _
			Item.CodModelloPrinter.ToString("D"), Item.CodSottoModelloPrinter, _
			Item.FP_ComPort, Item.FP_BaudRate, Item.FP_DataBits, Item.FP_Parity, Item.FP_StopBits, Item.FP_NumTransOnStart, _
			Item.TPTouch_PathCartellaDati, Item.TPTouch_RemoteCmdAddress, Item.TPTouch_RemoteCmdPort, _
			Item.TimeStamp, Nothing
		}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		' Saving the new timestamp lets a later UpdItem or DelItem on the same item send the
		' current value.
		Item.TimeStamp = SPData.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RegsCassa UpdItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'--------------------------------------------------------------
	Public Sub DelItem(ByRef Item As RegCassa)
		'>>> Esequi la Stored Procedure per cancellare il Registratore di Cassa
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspDelRegistratoreCassa")

		'Parameters
		SPData.ParamNames = New String() {"@IDRegCassa", "@TimeStampCol"}

		' Both the ID and the last-known timestamp are sent, so the item should come from GetItem
		' or an earlier save.
		SPData.ParamValues = New Object() {Item.ID, Item.TimeStamp}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RegsCassa DelItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'---------------------------------------------------------------------
	'Check Consistenza Registro di Cassa
	Public Function CheckItem(ByRef Item As RegCassa) As CheckItemResult
		' The checks run in order and the first failure is returned. An empty code stops here,
		' before any database query runs.
		If String.IsNullOrEmpty(Item.Codice) Then
			Return CheckItemResult.CodiceObbligatorio
		End If

		' A new item has ID -1, so every row in the store counts. A saved item leaves out its own
		' row.
		If Not CheckUniqueItemCod(Item.Codice, Item.ID, Item.IDPV) Then
			Return CheckItemResult.CodiceNonUnivoco
		End If

		If String.IsNullOrEmpty(Item.Descrizione) Then
			Return CheckItemResult.DescrizioneObbligatoria
		End If

		Return CheckItemResult.OK
	End Function

	'---------------------------------------------------------------------
	Public Enum ModelloPrinter
		''' <summary>
		''' These numbers are what gets stored, since the save methods send them with ToString("D").
		''' Renumbering a member changes the meaning of existing rows.
		''' </summary>
		Nessuno = 0
		DitronZip = 1
		CustomTike = 2
		RCH_MultiDrive = 3
		FASY_XONXOF = 4
		CustomSE = 5
		Virtuale = 9999
	End Enum
	'Struttura
	Public Structure RegCassa
		Public ID As Integer
		Public IDPV As Integer

		Public Codice As String
		Public Descrizione As String

		Public CodModelloPrinter As ModelloPrinter
		Public CodSottoModelloPrinter As Short

		Public FP_DeviceName As String
		Public FP_ComPort As String
		Public FP_BaudRate As Integer
		Public FP_DataBits As Byte
		Public FP_Parity As Byte
		Public FP_StopBits As Byte
		Public FP_NumTransOnStart As Boolean

		Public TPTouch_RemoteCmdAddress As String
		Public TPTouch_RemoteCmdPort As Integer
		Public TPTouch_PathCartellaDati As String

		Public TimeStamp As Object

		Public IDClusterPrezzi As Integer

		''' <summary>
		''' An ID of -1 marks a record that has not been saved, and GetItemID's not-found result
		''' matches it. The default printer is DitronZip rather than Nessuno, and the sub-model is
		''' -1.
		''' </summary>
		Public Sub SetDefault()
			ID = -1
			IDPV = -1
			IDClusterPrezzi = -1

			Codice = String.Empty
			Descrizione = String.Empty

			CodModelloPrinter = ModelloPrinter.DitronZip
			CodSottoModelloPrinter = -1

			FP_DeviceName = String.Empty
			FP_ComPort = String.Empty
			FP_BaudRate = 0
			FP_DataBits = 0
			FP_Parity = 0
			FP_StopBits = 0
			FP_NumTransOnStart = False

			TPTouch_PathCartellaDati = String.Empty
			TPTouch_RemoteCmdAddress = String.Empty
			TPTouch_RemoteCmdPort = 0

			TimeStamp = Nothing
		End Sub
	End Structure
	''' <summary>
	''' The members follow the order in which CheckItem runs its checks.
	''' </summary>
	Public Enum CheckItemResult
		OK
		CodiceObbligatorio
		CodiceNonUnivoco
		DescrizioneObbligatoria
	End Enum

	'---------------------------------------------------------------------
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		' Passes the base class the table, view, ID column and code column names that the queries
		' in this class use.
		MyBase.New(DBParams, "RegistratoreCassa", "viewRegistratoreCassa", "IDRegCassa", "Codice", New String() {"IDRegCassa"})
	End Sub
End Class
