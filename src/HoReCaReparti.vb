' Manages sales-point departments in HoReCa_Reparto, each tied to a till department
' (IDRepartoCassa), to VAT rates and to the look of its on-screen key. Generic table access comes
' from the base class, which the constructor configures with table, view, ID and code column
' names. Lookups run as SQL text, while inserts, updates and deletes go through stored procedures
' that return the row timestamp and, on insert, the new ID. A department can be found by code, by
' description with till department, or by till department alone, and every path except the plain
' code lookup can create the missing row.
Imports System.Data.SqlClient
Imports Sydadex.Base
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports System.Data.SqlTypes
Imports Sydadex.Shared

Public Class HoReCaReparti
	Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Enumerations"

	''' <summary>
	''' Stored as its numeric value. AddItem and UpdItem send ToString("D"), so Medio goes as "2",
	''' and GetItem casts the column back to the enum.
	''' </summary>
	Public Enum DimensioneTasto As Short
		Piccolo = 1
		Medio = 2
		Grande = 3
	End Enum

	''' <summary>
	''' CheckItem tests IDPV, till department, required code, code uniqueness and description, in
	''' that order, and returns the first failure.
	''' </summary>
	Public Enum CheckItemResult
		OK
		CodiceObbligatorio
		CodiceNonUnivoco
		DescrizioneObbligatoria
		IDPVObbligatorio
		IDRepartoCassaObbligatorio
	End Enum

#End Region

#Region "Structures"

	Public Structure HoReCaReparto
		Public ID As Integer
		Public IDPV As Integer
		Public IDRepartoCassa As Integer
		Public Codice As String
		Public Descrizione As String
		Public Lotterie As Boolean
		Public Banco As Boolean
		Public Tavoli As Boolean
		Public ProfiloTerm1 As Boolean
		Public ProfiloTerm2 As Boolean
		Public ProfiloTerm3 As Boolean
		Public IDAliquotaIVAVendita As Integer
		Public IDAliquotaIVAMescita As Integer
		Public TastoCodDimensione As DimensioneTasto
		Public TastoColoreSfondo As Integer
		Public TastoColoreCarattere As Integer
		Public TastoFontFLPredefinito As Boolean
		Public TastoFontSize As Byte
		Public TastoFontName As String
		Public TastoFontFLGrassetto As Boolean
		Public TimeStamp As Object

		''' <summary>
		''' The defaults describe a medium white key with black, bold, 8-point Arial text:
		''' RGB(&amp;HFF, &amp;HFF, &amp;HFF) is 16777215 and RGB(0, 0, 0) is 0. IDs of -1 mark
		''' unset references, and CheckItem rejects them for IDPV and IDRepartoCassa.
		''' </summary>
		Public Sub SetDefault()

			Me.ID = -1
			Me.IDPV = -1
			Me.IDRepartoCassa = -1
			Me.Codice = String.Empty
			Me.Descrizione = String.Empty
			Me.Lotterie = False
			Me.Banco = False
			Me.Tavoli = False
			Me.ProfiloTerm1 = False
			Me.ProfiloTerm2 = False
			Me.ProfiloTerm3 = False
			Me.IDAliquotaIVAVendita = -1
			Me.IDAliquotaIVAMescita = -1
			Me.TastoCodDimensione = DimensioneTasto.Medio
			Me.TastoColoreSfondo = RGB(&HFF, &HFF, &HFF)
			Me.TastoColoreCarattere = RGB(0, 0, 0)
			Me.TastoFontFLPredefinito = True
			Me.TastoFontSize = 8
			Me.TastoFontName = "Arial"
			Me.TastoFontFLGrassetto = True
			Me.TimeStamp = Nothing
		End Sub

	End Structure

#End Region

	''' <summary>
	''' An empty code always counts as unique, so several departments of one sales point may have no
	''' code. Otherwise it counts rows with the same trimmed code under IDPV, excluding the item
	''' itself when its ID is not -1.
	''' </summary>
	Private Function CheckUniqueItemCod(ByVal Codice As String, _
											ByVal IDPV As Integer, _
											ByVal ItemID As Integer) As Boolean
		Dim strSQL As String

		If String.IsNullOrEmpty(Codice) Then
			Return True
		End If

		If ItemID = -1 Then
			strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'", _
						 "HoReCa_Reparto", IDPV, Codice.Trim.Replace("'", "''"))
		Else
			strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDHoReCaReparto <> {1} AND IDPV = {2} AND Codice = '{3}'", _
						 "HoReCa_Reparto", ItemID, IDPV, Codice.Trim.Replace("'", "''"))
		End If

		Return CInt(New MSSqlServer().ExecuteScalar(strSQL, _DBConn)) = 0
	End Function

	''' <summary>
	''' Exact lookup by IDPV and code, with quotes doubled and the code not trimmed. Returns -1 when
	''' the scalar comes back as Nothing.
	''' </summary>
	Public Function GetItemID(ByVal IDPV As Integer, _
								 ByVal Codice As String) As Integer
		Dim strSQL As String
		Dim objItemID As Object

		strSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'", _
				 "IDHoReCaReparto", "HoReCa_Reparto", _
				 "IDPV", IDPV, _
				 "Codice", Replace(Codice, "'", "''"))

		objItemID = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)

		If Not (objItemID Is Nothing) Then
			Return CInt(objItemID)
		Else
			Return -1
		End If
	End Function

	''' <summary>
	''' Delegates the lookup to the two-argument overload. With MakeItem True, a missing department
	''' is inserted with only IDPV, till department and code set, so its description stays empty and
	''' its VAT IDs stay -1 from SetDefault.
	''' </summary>
	Public Function GetItemID(ByVal IDPV As Integer, _
								 ByVal Codice As String, _
								 ByVal IDRepCassa As Integer, _
								 Optional ByVal MakeItem As Boolean = False) As Integer
		Dim intItemID As Integer
		Dim objRepDB As HoReCaReparto

		intItemID = GetItemID(IDPV, Codice)

		If intItemID = -1 Then
			If MakeItem Then
				objRepDB = New HoReCaReparto
				objRepDB.SetDefault()
				objRepDB.IDPV = IDPV
				objRepDB.IDRepartoCassa = IDRepCassa
				objRepDB.Codice = Codice
				AddItem(objRepDB)
				intItemID = objRepDB.ID
			End If
		End If

		Return intItemID
	End Function

	''' <summary>
	''' Finds a department by trimmed description and till department. Unlike the code overloads, it
	''' always creates the department when missing, with the given VAT rates and an empty code.
	''' Returns -1 only for an empty description.
	''' </summary>
	Public Function GetItemID(ByVal IDPV As Integer, _
							  ByVal Descrizione As String, _
							  ByVal IDRepCassa As Integer, _
							  ByVal IDAliquotaIVAMescita As Integer, _
							  ByVal IDAliquotaIVAVendita As Integer) As Integer
		Dim objItemID As Object
		Dim strSQL As String
		Dim intItemID As Integer
		Dim objReparto As HoReCaReparto

		If String.IsNullOrEmpty(Descrizione) Then
			Return -1
		End If

		strSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5} AND {6} = '{7}'", _
							   "IDHoReCaReparto", "HoReCa_Reparto", _
							   "IDPV", IDPV, _
							   "IDRepartoCassa", IDRepCassa, _
							   "Descrizione", Descrizione.Trim.Replace("'", "''"))
		objItemID = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)
		intItemID = If(objItemID Is Nothing, -1, CInt(objItemID))

		If intItemID = -1 Then
			objReparto = New HoReCaReparto
			objReparto.SetDefault()
			objReparto.IDPV = IDPV
			objReparto.IDRepartoCassa = IDRepCassa
			objReparto.Descrizione = Descrizione.Trim
			objReparto.IDAliquotaIVAMescita = IDAliquotaIVAMescita
			objReparto.IDAliquotaIVAVendita = IDAliquotaIVAVendita
			AddItem(objReparto)
			intItemID = objReparto.ID
		End If

		Return intItemID
	End Function

	''' <summary>
	''' Matches on IDPV and the till department only, ignoring description, so an existing
	''' department on that till department is returned whatever its name. Otherwise one described as
	''' "Tabacchi" is created with the given VAT rates.
	''' </summary>
	Public Function GetItemID_Tabaccchi(ByVal IDPV As Integer, _
										ByVal IDRepCassaTabacchi As Integer, _
										ByVal IDAliquotaIVAMescita As Integer, _
										ByVal IDAliquotaIVAVendita As Integer) As Integer
		Dim objItemID As Object
		Dim strSQL As String
		Dim intItemID As Integer
		Dim objReparto As HoReCaReparto

		strSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", _
							   "IDHoReCaReparto", "HoReCa_Reparto", _
							   "IDPV", IDPV, _
							   "IDRepartoCassa", IDRepCassaTabacchi)
		objItemID = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)
		intItemID = If(objItemID Is Nothing, -1, CInt(objItemID))

		If intItemID = -1 Then
			objReparto = New HoReCaReparto
			objReparto.SetDefault()
			objReparto.IDPV = IDPV
			objReparto.IDRepartoCassa = IDRepCassaTabacchi
			objReparto.Descrizione = "Tabacchi"
			objReparto.IDAliquotaIVAMescita = IDAliquotaIVAMescita
			objReparto.IDAliquotaIVAVendita = IDAliquotaIVAVendita
			AddItem(objReparto)
			intItemID = objReparto.ID
		End If

		Return intItemID
	End Function

	''' <summary>
	''' Copies each view column into the structure, mapping the FL columns to the Boolean flags.
	''' When no row matches, the SetDefault values come back with ID -1.
	''' </summary>
	Public Function GetItem(ByVal IDHoReCaReparto As Integer) As HoReCaReparto
		Dim strSQL As String
		Dim objDR As SqlDataReader
		Dim objItem As HoReCaReparto

		strSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
							   "viewHoReCa_Reparto", _
							   "IDHoReCaReparto", IDHoReCaReparto)

		objDR = New MSSqlServer().ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

		objItem = New HoReCaReparto
		objItem.SetDefault()
		If objDR.Read() Then
			objItem.ID = objDR.Item("IDHoReCaReparto")
			objItem.IDPV = objDR.Item("IDPV")
			objItem.IDRepartoCassa = objDR.Item("IDRepartoCassa")
			objItem.Codice = objDR.Item("Codice").ToString
			objItem.Descrizione = objDR.Item("Descrizione").ToString
			objItem.Lotterie = objDR.Item("FLLotterie")
			objItem.Banco = objDR.Item("FLBanco")
			objItem.Tavoli = objDR.Item("FLTavoli")
			objItem.ProfiloTerm1 = objDR.Item("FLProfiloTerm1")
			objItem.ProfiloTerm2 = objDR.Item("FLProfiloTerm2")
			objItem.ProfiloTerm3 = objDR.Item("FLProfiloTerm3")
			objItem.IDAliquotaIVAVendita = objDR.Item("IDAliquotaIVAVendita")
			objItem.IDAliquotaIVAMescita = objDR.Item("IDAliquotaIVAMescita")
			objItem.TastoCodDimensione = CType(objDR.Item("TastoCodDimensione"), DimensioneTasto)
			objItem.TastoColoreSfondo = objDR.Item("TastoColoreSfondo")
			objItem.TastoColoreCarattere = objDR.Item("TastoColoreCarattere")
			objItem.TastoFontFLPredefinito = objDR.Item("TastoFontFLPredefinito")
			objItem.TastoFontSize = objDR.Item("TastoFontSize")
			objItem.TastoFontName = objDR.Item("TastoFontName").ToString
			objItem.TastoFontFLGrassetto = objDR.Item("TastoFontFLGrassetto")
			objItem.TimeStamp = objDR.Item("TimeStampCol")
		End If
		objDR.Close()

		Return objItem
	End Function

	Public Sub AddItem(ByRef Item As HoReCaReparto)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspInsHoReCaReparto", _
															 "@TimeStampCol", _
															 "@IDHoReCaReparto")
		objMSSQLStoredProc.ParamNames = {"@IDPV", "@IDRepartoCassa", "@Codice", "@Descrizione",
										  "@FLLotterie", "@FLBanco", "@FLTavoli",
										  "@FLProfiloTerm1", "@FLProfiloTerm2", "@FLProfiloTerm3",
										  "@IDAliquotaIVAVendita", "@IDAliquotaIVAMescita",
										  "@TastoCodDimensione", "@TastoColoreSfondo", "@TastoColoreCarattere",
										  "@TastoFontFLPredefinito", "@TastoFontSize", "@TastoFontName", "@TastoFontFLGrassetto",
										  "@TimeStampCol", "@IDHoReCaReparto"}
		objMSSQLStoredProc.ParamValues = {Item.IDPV, Item.IDRepartoCassa, Item.Codice, Item.Descrizione,
										   Item.Lotterie, Item.Banco, Item.Tavoli,
										   Item.ProfiloTerm1, Item.ProfiloTerm2, Item.ProfiloTerm3,
										   Item.IDAliquotaIVAVendita, Item.IDAliquotaIVAMescita,
										   Item.TastoCodDimensione.ToString("D"), Item.TastoColoreSfondo, Item.TastoColoreCarattere,
										   Item.TastoFontFLPredefinito, Item.TastoFontSize, Item.TastoFontName, Item.TastoFontFLGrassetto,
										   Nothing, -1}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.ID = objMSSQLStoredProc.IDFieldValue
		Item.TimeStamp = objMSSQLStoredProc.TimeStampFieldValue
	End Sub

	Public Sub UpdItem(ByRef Item As HoReCaReparto)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspUpdHoReCaReparto", _
															 "@TimeStampCol", _
															 Nothing)
		objMSSQLStoredProc.ParamNames = {"@IDHoReCaReparto", "@IDPV", "@IDRepartoCassa", "@Codice", "@Descrizione",
										  "@FLLotterie", "@FLBanco", "@FLTavoli",
										  "@FLProfiloTerm1", "@FLProfiloTerm2", "@FLProfiloTerm3",
										  "@IDAliquotaIVAVendita", "@IDAliquotaIVAMescita",
										  "@TastoCodDimensione", "@TastoColoreSfondo", "@TastoColoreCarattere",
										  "@TastoFontFLPredefinito", "@TastoFontSize", "@TastoFontName", "@TastoFontFLGrassetto",
										  "@OriginalTimeStampCol", "@TimeStampCol"}
		objMSSQLStoredProc.ParamValues = {Item.ID, Item.IDPV, Item.IDRepartoCassa, Item.Codice, Item.Descrizione,
										   Item.Lotterie, Item.Banco, Item.Tavoli,
										   Item.ProfiloTerm1, Item.ProfiloTerm2, Item.ProfiloTerm3,
										   Item.IDAliquotaIVAVendita, Item.IDAliquotaIVAMescita,
										   Item.TastoCodDimensione.ToString("D"), Item.TastoColoreSfondo, Item.TastoColoreCarattere,
										   Item.TastoFontFLPredefinito, Item.TastoFontSize, Item.TastoFontName, Item.TastoFontFLGrassetto,
										   Item.TimeStamp, Nothing}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.TimeStamp = objMSSQLStoredProc.TimeStampFieldValue
	End Sub

	''' <summary>
	''' Sends the ID and the last-read timestamp; nothing is read back.
	''' </summary>
	Public Sub DelItem(ByRef Item As HoReCaReparto)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspDelHoReCaReparto", _
															 Nothing, _
															 Nothing)
		objMSSQLStoredProc.ParamNames = {"@IDHoReCaReparto", "@TimeStampCol"}
		objMSSQLStoredProc.ParamValues = {Item.ID, Item.TimeStamp}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)
	End Sub

	''' <summary>
	''' With CodRequired False an empty code passes, and CheckUniqueItemCod also lets it through, so
	''' only the description can still fail. With CodRequired True and a code "A" already used by
	''' another department of the same IDPV, the result is CodiceNonUnivoco.
	''' </summary>
	Public Function CheckItem(ByRef Item As HoReCaReparto, ByVal CodRequired As Boolean) As CheckItemResult

		If Item.IDPV = -1 Then
			Return CheckItemResult.IDPVObbligatorio
		End If

		If Item.IDRepartoCassa = -1 Then
			Return CheckItemResult.IDRepartoCassaObbligatorio
		End If

		If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then
			Return CheckItemResult.CodiceObbligatorio
		End If

		If Not CheckUniqueItemCod(Item.Codice, Item.IDPV, Item.ID) Then
			Return CheckItemResult.CodiceNonUnivoco
		End If

		If String.IsNullOrEmpty(Item.Descrizione) Then
			Return CheckItemResult.DescrizioneObbligatoria
		End If

		Return CheckItemResult.OK
	End Function

	''' <summary>
	''' The base class receives the table, the view, the ID column, the code column and a
	''' one-element column list.
	''' </summary>
	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

		MyBase.New(DBParams,
					"HoReCa_Reparto",
					"viewHoReCa_Reparto",
					"IDHoReCaReparto",
					"Codice",
					{"IDHoReCaReparto"})
	End Sub

End Class
