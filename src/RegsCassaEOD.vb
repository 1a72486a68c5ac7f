' Keeps end-of-day closure records for each cash register in RegistratoreCassa_EOD, keyed by Long
' IDs. GetItemID finds a closure by register, closure number and exact date-time. GetItem fills a
' RegCassaEOD structure from the table. AddItem and UpdItem run stored procedures and write the
' returned ID and timestamp back into the ByRef item. SetExportFlag marks one closure as exported
' with a direct UPDATE.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports System.Data.SqlClient
'------------------------------------------------------------------------------
'
' RegsCassaEOD
'
' Gestione anagrafica Chiusure di Registratori di Cassa
'
'------------------------------------------------------------------------------
''' <summary>
''' End-of-day closures of a register, with 64-bit IDs.
''' </summary>
Public Class RegsCassaEOD
	Inherits AnagBaseItemWithInt64ID

	'------------------------------------------------------------------------------
	' Restituisce l'ID di una determinata Chiusura di Registratore di Cassa, individuata tramite 
	' - ID del registratore di cassa, e
	' - Numero della chiusura, e
	' - Data
	'------------------------------------------------------------------------------
	Public Function GetItemID(ByVal IDRegCassa As Integer, ByVal NumChiusura As Integer, ByVal Data As Date) As Long
		Dim SQLCmd As String
		Dim obj As Object

		' The date is written as year, month and day digits followed by the time, which SQL Server
		' reads the same way under any language setting. Fractions of a second are not written, so
		' the stored Data must match to the whole second. TOP 1 keeps the result to a single ID if
		' there are duplicates.
		SQLCmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} = {5} AND {6} = '{7:yyyyMMdd HH:mm:ss}'", _
				  "IDRegCassaEOD", "RegistratoreCassa_EOD", "IDRegCassa", IDRegCassa, "NumChiusura", NumChiusura, "Data", Data)
		obj = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

		' No row or NULL gives -1, cast to Long to match the 64-bit key.
		Return If(obj Is Nothing OrElse IsDBNull(obj), -1, CType(obj, Long))
	End Function

	'------------------------------------------------------------------------------
	' Restituisce i dati di una specifica Chiusura di Registratore di Cassa
	'------------------------------------------------------------------------------
	Public Function GetItem(ByVal IDRegCassaEOD As Long) As RegCassaEOD
		Dim SQLSelect As String
		Dim DRresult As SqlDataReader
		Dim Item As RegCassaEOD

		' The row is read from the base table, not from the view passed to the base constructor.
		SQLSelect = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "RegistratoreCassa_EOD", "IDRegCassaEOD", IDRegCassaEOD)
		DRresult = _MSSqlServer.ExecuteReader(SQLSelect, _DBConn, CommandBehavior.SingleResult, 360)

		' Setting the structure to Nothing also leaves TimeStamp as Nothing, which SetDefault does
		' not change. A missing row therefore returns defaults with ID -1.
		Item = Nothing
		Item.SetDefault()

		If DRresult.Read Then
			'>>> Leggi Chiusura di Registratore di Cassa dal DB
			Item.ID = DRresult("IDRegCassaEOD")
			Item.IDRegCassa = DRresult("IDRegCassa")

			Item.NumChiusura = DRresult("NumChiusura")
			' The fields below are assigned directly, so their columns must not be NULL or the
			' conversion throws.
			Item.Data = DRresult("Data")

			Item.Corrispettivo = DRresult("Corrispettivo")
			Item.Progressivo = DRresult("Progressivo")

			Item.ValAnnulli = DRresult("ValAnnulli")
			Item.ValResi = DRresult("ValResi")
			Item.ValSconti = DRresult("ValSconti")

			Item.NumTransAbortite = DRresult("NumTransAbortite")
			Item.ValTransAbortite = DRresult("ValTransAbortite")

			' The stored Short is converted to StatoTrasm, the same number that AddItem sends
			' through "D".
			Item.CodStatoTrasm = DRresult("CodStatoTrasm")
			Item.IDTrasm = DRresult("IDTrasm")

			Item.TimeStamp = DRresult("TimeStampCol")
		End If
		' The reader is closed here after one row at most has been read.
		DRresult.Close()

		Return Item
	End Function

	'------------------------------------------------------------------------------
	' Aggiungi nuova chiusura di Registratore di Cassa
	'------------------------------------------------------------------------------
	Public Sub AddItem(ByRef Item As RegCassaEOD)
		'>>> Esequi la Stored Procedure per inserire la Chiusura di Registratore di Cassa
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspInsRegCassaEOD", "@TimeStampCol", "@IDRegCassaEOD")

		'Parameters
		SPData.ParamNames = New String() {
			"@IDRegCassa", "@NumChiusura", "@Data", _
			"@Corrispettivo", "@Progressivo", _
			"@ValAnnulli", "@ValResi", "@ValSconti", _
			"@NumTransAbortite", "@ValTransAbortite", _
			"@CodStatoTrasm", "@IDTrasm", _
			"@TimeStampCol", "@IDRegCassaEOD"
		}

		' Values line up with ParamNames by position. TrasmessoSenzaRisposta, for example, is sent
		' as "3". Nothing and -1 fill the timestamp and ID output slots named in the constructor.
		SPData.ParamValues = New Object() {
			Item.IDRegCassa, Item.NumChiusura, Item.Data, _
			Item.Corrispettivo, Item.Progressivo, _
			Item.ValAnnulli, Item.ValResi, Item.ValSconti, _
			Item.NumTransAbortite, Item.ValTransAbortite, _
			Item.CodStatoTrasm.ToString("D"), Item.IDTrasm, _
			Nothing, -1
		}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		' Copies the generated 64-bit ID and the new timestamp back into the caller's item.
		Item.ID = CType(SPData.IDFieldValue, Long)
		Item.TimeStamp = SPData.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RegsCassaEOD AddItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'------------------------------------------------------------------------------
	' Modifica chiusura di Registratore di Cassa
	'------------------------------------------------------------------------------
	Public Sub UpdItem(ByRef Item As RegCassaEOD)
		'>>> Esequi la Stored Procedure per modificare la Chiusura di Registratore di Cassa
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspUpdRegCassaEOD", "@TimeStampCol")

		'Parameters
		SPData.ParamNames = New String() {
			"@IDRegCassaEOD", "@IDRegCassa", "@NumChiusura", "@Data", _
			"@Corrispettivo", "@Progressivo", _
			"@ValAnnulli", "@ValResi", "@ValSconti", _
			"@NumTransAbortite", "@ValTransAbortite", _
			"@CodStatoTrasm", "@IDTrasm", _
			"@OriginalTimeStampCol", "@TimeStampCol"
		}

		' The last-known TimeStamp is sent as the original, and Nothing fills the new-timestamp
		' output slot.
		SPData.ParamValues = New Object() {
			Item.ID, Item.IDRegCassa, Item.NumChiusura, Item.Data, _
			Item.Corrispettivo, Item.Progressivo, _
			Item.ValAnnulli, Item.ValResi, Item.ValSconti, _
			Item.NumTransAbortite, Item.ValTransAbortite, _
			Item.CodStatoTrasm.ToString("D"), Item.IDTrasm, _
			Item.TimeStamp, Nothing
		}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		' Keeping the returned timestamp lets a later UpdItem on the same item send the current
		' value.
		Item.TimeStamp = SPData.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RegsCassaEOD UpdItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'Set the "Exported" flag
	Public Sub SetExportFlag(ByVal IDRegCassaEOD As Long)
		Dim SQLcmd As String

		' Sets FLEsportato to 1 for one closure. An ID that matches no row changes nothing. The
		' item's in-memory TimeStamp is not refreshed here.
		SQLcmd = String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", "RegistratoreCassa_EOD", "FLEsportato", "IDRegCassaEOD", IDRegCassaEOD)
		Call _MSSqlServer.ExecuteNonQuery(SQLcmd, _DBConn, 30)
	End Sub

	'------------------------------------------------------------------------------
	'Struttura Chiusura Registratore di Cassa
	Public Structure RegCassaEOD
		''' <summary>
		''' ID is a Long to match the Int64 key of the base class, while IDRegCassa stays an Integer
		''' like RegsCassa's IDs.
		''' </summary>
		Public ID As Long
		Public IDRegCassa As Integer
		Public NumChiusura As Integer
		Public Data As Date

		Public Corrispettivo As Decimal
		Public Progressivo As Decimal

		Public ValAnnulli As Decimal
		Public ValResi As Decimal
		Public ValSconti As Decimal

		Public NumTransAbortite As Short
		Public ValTransAbortite As Decimal

		Public CodStatoTrasm As StatoTrasm
		Public IDTrasm As Long

		Public TimeStamp As Object

		''' <summary>
		''' -1 in ID, IDRegCassa, NumChiusura and IDTrasm marks values not yet set. Data gets a
		''' fixed placeholder date.
		''' </summary>
		Public Sub SetDefault()
			ID = -1
			IDRegCassa = -1
			NumChiusura = -1
			Data = #1/1/1900#

			Corrispettivo = 0D
			Progressivo = 0D

			ValAnnulli = 0D
			ValResi = 0D
			ValSconti = 0D

			NumTransAbortite = 0
			ValTransAbortite = 0D

			CodStatoTrasm = StatoTrasm.Nessuno
			IDTrasm = -1
		End Sub
	End Structure

	'------------------------------------------------------------------------------
	Public Enum StatoTrasm As Short
		''' <summary>
		''' Stored as a Short, which is why GetItem can convert the column straight to this enum.
		''' </summary>
		Nessuno = 0
		Trasmesso = 1
		NonTrasmeso = 2
		TrasmessoSenzaRisposta = 3
	End Enum

	'------------------------------------------------------------------------------
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		' Unlike RegsCassa, no code column is passed, so closures are found only by their numeric
		' ID or by GetItemID's three fields.
		MyBase.New(DBParams, "RegistratoreCassa_EOD", "viewRegistratoreCassa_EOD", "IDRegCassaEOD", New String() {"IDRegCassaEOD"})
	End Sub
End Class
