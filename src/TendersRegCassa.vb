Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports System.Data.SqlClient
'------------------------------------------------------------------------------
'
'  TendersRegCassa
'
'------------------------------------------------------------------------------
''' <summary>
''' Payment types accepted at each store. A tender is found by store plus code, or by store plus
''' description.
''' </summary>
Public Class TendersRegCassa
	Inherits AnagBaseItemWithIntIDAndStrCode

	'------------------------------------------------------------------------------
	' Restituisce l'ID di un determinato Tender, individuato tramite 
	' - Codice del punto vendita, e
	' - Codice del tender
	'------------------------------------------------------------------------------
	Public Function GetItemID(ByVal Codice As String, ByVal CodicePV As String, Optional ByVal Descrizione As String = Nothing, Optional ByVal MakeItem As Boolean = False) As Integer
		Dim SQLCmd As String
		Dim obj As Object
		Dim IDPV As Integer

		' The store code is trimmed before the lookup. An unknown store gives IDPV -1, and no
		' tender is created for it.
		SQLCmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'", "IDPV", "PuntoVendita", "Codice", Replace(CodicePV.Trim, "'", "''"))
		obj = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

		IDPV = If(obj Is Nothing OrElse IsDBNull(obj), -1, CType(obj, Integer))

		' With four arguments this calls the by-code overload.
		Return GetItemID(Codice, IDPV, Descrizione, MakeItem AndAlso IDPV <> -1)
	End Function

	' ------------------------------------------------------------------------------------- **
	' Restituisce l'ID di un determinato Tender del Registratore di Cassa, individuato
	' tramite IDPV e Descrizione
	'
	' Se il Tender non è stato trovato
	' e richiesta la creazione
	'    Lo crea con IDPV e Descrizione
	' non richiesta la creazione
	'    restituisce -1 
	' ------------------------------------------------------------------------------------- **
	Public Function GetItemID(ByVal Descrizione As String, ByVal IDPV As Integer, ByVal MakeItem As Boolean) As Integer

		' ----------------------------------------------------------------------------------- **
		' Cerco l'item con IDPV e Descrizione nel DB
		' Nota: l'indice [UC_RegistratoreCassaTender_Desc] non è case sensitive
		' ----------------------------------------------------------------------------------- **
		Dim SQLCmd As String
		' A call with three arguments whose third is Boolean binds to this overload, which looks
		' up by description, not by code.
		Dim obj As Object
		Dim ID As Integer
		Dim Item As TenderRegCassa

		SQLCmd = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'", _
				 "IDTenderRegCassa", "RegistratoreCassa_Tender", _
				 "IDPV", IDPV, _
				 "Descrizione", Replace(Descrizione.Trim, "'", "''"))

		obj = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

		ID = If(obj Is Nothing OrElse IsDBNull(obj), -1, CType(obj, Integer))

		' ----------------------------------------------------------------------------------- **
		' Se l'item NON esiste sul DB e 
		'    richiesta la creazione 
		'       Creo un nuovo item in db
		'    non richiesta la creazione
		'       resta ID=-1
		' ----------------------------------------------------------------------------------- **
		If ID = -1 AndAlso MakeItem Then

			' Create a default Tender
			Item = Nothing
			Item.SetDefault()

			Item.IDPV = IDPV
			' Text is stored trimmed and uppercased, so " carta " becomes "CARTA". Codice stays
			' empty.
			Item.Descrizione = Descrizione.ToUpper().Trim

			' Scrivo l'Item nel DB
			AddItem(Item)

			' Imposto l'ID dell'Item aggiunta del DB
			ID = Item.ID

		End If

		Return ID
	End Function


	'------------------------------------------------------------------------------
	' Restituisce l'ID di un determinato Tender, individuato tramite 
	' - ID del punto vendita, e
	' - Codice del tender
	'------------------------------------------------------------------------------
	Public Function GetItemID(ByVal Codice As String, ByVal IDPV As Integer, Optional ByVal Descrizione As String = Nothing, Optional ByVal MakeItem As Boolean = False) As Integer
		Dim SQLCmd As String
		Dim obj As Object
		Dim ID As Integer
		Dim Item As TenderRegCassa

		' The code is trimmed for the lookup and again when it is stored.
		SQLCmd = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'", _
				 "IDTenderRegCassa", "RegistratoreCassa_Tender", "IDPV", IDPV, "Codice", Replace(Codice.Trim, "'", "''"))

		obj = _MSSqlServer.ExecuteScalar(SQLCmd, _DBConn)

		ID = If(obj Is Nothing OrElse IsDBNull(obj), -1, CType(obj, Integer))

		If ID = -1 AndAlso MakeItem Then
			' Create a default Tender
			Item = Nothing
			Item.SetDefault()

			Item.IDPV = IDPV
			Item.Codice = Codice.Trim
			' Without a description, code 7 gives "Tender 7", not uppercased. A given description
			' is trimmed and uppercased.
			Item.Descrizione = If(String.IsNullOrEmpty(Descrizione), _
								  String.Format("Tender {0}", Codice), _
								  Descrizione.ToUpper().Trim)

			AddItem(Item)
			ID = Item.ID
		End If

		Return ID
	End Function

	'------------------------------------------------------------------------------
	' Inserimento nuovo Tender
	Public Sub AddItem(ByRef Item As TenderRegCassa)
		'>>> Esequi la Stored Procedure per inserire il Tender in Anagrafica
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspInsRegistratoreCassaTender", "@TimeStampCol", "@IDTenderRegCassa")

		'Parameters
		SPData.ParamNames = New String() {"@IDPV", "@Codice", "@Descrizione", "@FLContanti", "@Nota", "@TimeStampCol", "@IDTenderRegCassa"}
		' IsContanti is sent as 1 or 0. The last two values are placeholders for the output
		' timestamp and ID.
		SPData.ParamValues = New Object() {Item.IDPV, Item.Codice, Item.Descrizione, IIf(Item.IsContanti, 1, 0), Item.Nota, Nothing, -1}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.ID = CType(SPData.IDFieldValue, Integer)
		Item.TimeStamp = SPData.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "TendersRegCassa AddItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'------------------------------------------------------------------------------
	' Update Tender
	Public Sub UpdItem(ByRef Item As TenderRegCassa)
		'>>> Esequi la Stored Procedure per modificare il Tender in Anagrafica
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspUpdRegistratoreCassaTender", "@TimeStampCol")

		'Parameters
		SPData.ParamNames = New String() {"@IDTenderRegCassa", "@IDPV", "@Codice", "@Descrizione", "@FLContanti", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
		' Item.TimeStamp goes as the original value, and the returned one replaces it.
		SPData.ParamValues = New Object() {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, IIf(Item.IsContanti, 1, 0), Item.Nota, Item.TimeStamp, Nothing}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.TimeStamp = SPData.TimeStampFieldValue
		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "TendersRegCassa UpdItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'------------------------------------------------------------------------------
	' Cancellazione Tender
	Public Sub DelItem(ByRef Item As TenderRegCassa)
		'>>> Esequi la Stored Procedure per cancellare il Tender 
		Dim SPData As New MSSqlServer.SqlDBStoredProc("uspDelRegistratoreCassaTender")

		'Parameters
		SPData.ParamNames = New String() {"@IDTenderRegCassa", "@TimeStampCol"}
		' The ID and the timestamp last read identify the tender to delete.
		SPData.ParamValues = New Object() {Item.ID, Item.TimeStamp}

		'Execute
		_MSSqlServer.ExecStoredProcedure(SPData, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "TendersRegCassa DelItem", _
				SPData.ParamNames, SPData.ParamValues)
	End Sub

	'------------------------------------------------------------------------------
	' Struttura Tender Registratore di Cassa
	Public Structure TenderRegCassa
		''' <summary>
		''' ID = -1 means the tender is not stored yet.
		''' </summary>
		Public ID As Integer
		Public IDPV As Integer

		Public Codice As String
		Public Descrizione As String
		Public IsContanti As Boolean
		Public Nota As String

		Public TimeStamp As Object

		Public Sub SetDefault()
			ID = -1
			IDPV = -1

			Codice = String.Empty
			Descrizione = String.Empty
			IsContanti = False
			Nota = String.Empty

			TimeStamp = Nothing
		End Sub
	End Structure

	'------------------------------------------------------------------------------
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
		' The same table is used as both table and view.
		MyBase.New(DBParams, "RegistratoreCassa_Tender", "RegistratoreCassa_Tender", "IDTenderRegCassa", "Codice", New String() {"IDTenderRegCassa"})
	End Sub

End Class
