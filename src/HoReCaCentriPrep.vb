' Stores preparation centres in HoReCa_CentroPreparazione, each identified within a sales point by
' IDPV and a code, over a SqlConnection that the constructor opens and Dispose closes. Lookups and
' lists run as SQL text, while inserts, updates and deletes go through stored procedures that hand
' back the new ID and row timestamp. A caller fills a HoReCaCentroPrep, runs CheckItem, then
' AddItem or UpdItem, and must keep the returned timestamp on the structure for later UpdItem or
' DelItem calls. GetItemID can also create a missing centre through AddItem.
Imports System.Data.SqlClient
Imports Sydadex.Base
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports System.Data.SqlTypes
Imports Sydadex.Shared

Public Class HoReCaCentriPrep
	Implements IDisposable

#Region "Enumerations"

	Public Enum CheckItemResult
		OK
		CodiceObbligatorio
		CodiceNonUnivoco
		DescrizioneObbligatoria
	End Enum

#End Region

#Region "Structures"

	Public Structure HoReCaCentroPrep
		Public ID As Integer
		Public IDPV As Integer
		Public Codice As String
		Public Descrizione As String
		Public TimeStamp As Object

		''' <summary>
		''' -1 in ID and IDPV marks an unsaved or unset record. CheckUniqueItemCod reads ID -1 as a
		''' new item, and GetItem returns this state when no row matches.
		''' </summary>
		Public Sub SetDefault()

			Me.ID = -1
			Me.IDPV = -1
			Me.Codice = String.Empty
			Me.Descrizione = String.Empty
			Me.TimeStamp = Nothing
		End Sub
	End Structure

#End Region

	Private _DBConn As SqlConnection = Nothing
	Private disposedValue As Boolean

	''' <summary>
	''' Returns True when no other centre of the same IDPV has the trimmed code. For an existing
	''' item its own row is excluded, so re-saving item 7 with its unchanged code counts 0 rows and
	''' passes. Quotes are doubled before the code goes into the SQL text.
	''' </summary>
	Private Function CheckUniqueItemCod(ByVal Codice As String, _
										ByVal IDPV As Integer, _
										ByVal ItemID As Integer) As Boolean
		Dim strSQL As String

		If ItemID = -1 Then
			strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'", _
									"HoReCa_CentroPreparazione", IDPV, Codice.Trim.Replace("'", "''"))
		Else
			strSQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND IDHoReCaCentroPrep <> {2} AND Codice = '{3}'", _
									"HoReCa_CentroPreparazione", IDPV, ItemID, Codice.Trim.Replace("'", "''"))
		End If

		Return CInt(New MSSqlServer().ExecuteScalar(strSQL, _DBConn)) = 0
	End Function

	''' <summary>
	''' Returns -1 when the code is empty or not found. With MakeItem True, a missing centre is
	''' inserted through AddItem with the trimmed Descrizione or, when none is given, "Centro
	''' Preparazione " plus the code, so code "B1" gets "Centro Preparazione B1". The new ID is read
	''' from the structure that AddItem filled through ByRef. CheckItem is not run before this
	''' insert.
	''' </summary>
	Public Function GetItemID(ByVal IDPV As Integer, _
							  ByVal Codice As String, _
							  Optional ByVal Descrizione As String = Nothing, _
							  Optional ByVal MakeItem As Boolean = False) As Integer
		Dim objItemID As Object
		Dim strSQL As String
		Dim intItemID As Integer
		Dim objCentroPrepDB As HoReCaCentroPrep

		If String.IsNullOrEmpty(Codice) Then
			Return -1
		End If

		intItemID = -1

		strSQL = String.Format("SELECT {0} FROM {1} WHERE IDPV = {2} AND Codice = '{3}'", _
							   "IDHoReCaCentroPrep", "HoReCa_CentroPreparazione", _
							   IDPV, Codice.Replace("'", "''"))
		objItemID = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)

		If Not (objItemID Is Nothing) Then
			intItemID = CInt(objItemID)
		End If

		If intItemID = -1 Then
			If MakeItem Then
				objCentroPrepDB = New HoReCaCentroPrep
				objCentroPrepDB.SetDefault()
				objCentroPrepDB.IDPV = IDPV
				objCentroPrepDB.Codice = Codice
				If String.IsNullOrEmpty(Descrizione) Then
					objCentroPrepDB.Descrizione = "Centro Preparazione " + Codice
				Else
					objCentroPrepDB.Descrizione = Descrizione.Trim
				End If
				AddItem(objCentroPrepDB)
				intItemID = objCentroPrepDB.ID
			End If
		End If

		Return intItemID
	End Function

	''' <summary>
	''' Reads one row from the view by ID. If nothing matches, the structure keeps its SetDefault
	''' values, so callers test for ID = -1; the reader is closed before returning.
	''' </summary>
	Public Function GetItem(ByVal IDHoReCaCentroPrep As Integer) As HoReCaCentroPrep
		Dim strSQL As String
		Dim objDR As SqlDataReader
		Dim objItem As HoReCaCentroPrep

		strSQL = String.Format("SELECT * FROM {0} WHERE IDHoReCaCentroPrep = {1}", "viewHoReCa_CentroPreparazione", IDHoReCaCentroPrep)

		objDR = New MSSqlServer().ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

		objItem = New HoReCaCentroPrep
		objItem.SetDefault()
		If objDR.Read Then
			objItem.ID = objDR.Item("IDHoReCaCentroPrep")
			objItem.IDPV = objDR.Item("IDPV")
			objItem.Codice = objDR.Item("Codice").ToString
			objItem.Descrizione = objDR.Item("Descrizione").ToString
			objItem.TimeStamp = objDR.Item("TimeStampCol")
		End If
		objDR.Close()

		Return objItem
	End Function

	''' <summary>
	''' ParamNames and ParamValues pair by position. The trailing Nothing and -1 only fill the
	''' output parameters named in the constructor. Their results are copied into the caller's
	''' structure through ByRef.
	''' </summary>
	Public Sub AddItem(ByRef Item As HoReCaCentroPrep)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspInsHoReCaCentroPrep",
															 "@TimeStampCol",
															 "@IDHoReCaCentroPrep")
		objMSSQLStoredProc.ParamNames = {"@IDPV", "@Codice", "@Descrizione", "@TimeStampCol", "@IDHoReCaCentroPrep"}
		objMSSQLStoredProc.ParamValues = {Item.IDPV, Item.Codice, Item.Descrizione, Nothing, -1}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.ID = objMSSQLStoredProc.IDFieldValue
		Item.TimeStamp = objMSSQLStoredProc.TimeStampFieldValue
	End Sub

	Public Sub UpdItem(ByRef Item As HoReCaCentroPrep)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspUpdHoReCaCentroPrep",
															 "@TimeStampCol",
															 Nothing)
		objMSSQLStoredProc.ParamNames = {"@IDHoReCaCentroPrep", "@IDPV", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
		objMSSQLStoredProc.ParamValues = {Item.ID, Item.IDPV, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.TimeStamp = objMSSQLStoredProc.TimeStampFieldValue
	End Sub

	Public Sub DelItem(ByRef Item As HoReCaCentroPrep)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspDelHoReCaCentroPrep", Nothing, Nothing)
		objMSSQLStoredProc.ParamNames = {"@IDHoReCaCentroPrep", "@TimeStampCol"}
		objMSSQLStoredProc.ParamValues = {Item.ID, Item.TimeStamp}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)
	End Sub

	''' <summary>
	''' With no Fields the query selects "*", and Filter and Sort are appended as raw SQL. For
	''' Fields {"Codice","Descrizione"} and Filter "IDPV = 3" the text is "SELECT Codice,Descrizione
	''' FROM viewHoReCa_CentroPreparazione WHERE IDPV = 3".
	''' </summary>
	Public Function ItemList(Optional ByVal Fields As String() = Nothing, _
							 Optional ByVal Filter As String = Nothing, _
							 Optional ByVal Sort As String = Nothing) As DataTable
		Dim strSQL As String

		strSQL = "SELECT {0} FROM {1}"

		If Fields Is Nothing OrElse Fields.Length = 0 Then
			strSQL = String.Format(strSQL, "*", "viewHoReCa_CentroPreparazione")
		Else
			strSQL = String.Format(strSQL, String.Join(",", Fields), "viewHoReCa_CentroPreparazione")
		End If
		If Not String.IsNullOrEmpty(Filter) Then
			strSQL = strSQL + " WHERE " + Filter
		End If
		If Not String.IsNullOrEmpty(Sort) Then
			strSQL = strSQL + " ORDER BY " + Sort
		End If

		Return New MSSqlServer().GetDataTable(strSQL, _DBConn, "IDHoReCaCentroPrep", 360, Nothing)
	End Function

	''' <summary>
	''' Stops at the first failed rule. The uniqueness test queries the database, so it runs only
	''' after the code is known to be present.
	''' </summary>
	Public Function CheckItem(ByRef Item As HoReCaCentroPrep) As CheckItemResult

		If String.IsNullOrEmpty(Item.Codice) Then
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

	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

		_DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
	End Sub

	''' <summary>
	''' Closes the connection only if it is open, then disposes it and clears the field. When
	''' disposing is False, nothing is released.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If _DBConn.State = ConnectionState.Open Then
					_DBConn.Close()
				End If
				_DBConn.Dispose()
				_DBConn = Nothing
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserisci il codice di pulitura in Dispose(disposing As Boolean).
		Dispose(disposing:=True)
		GC.SuppressFinalize(Me)
	End Sub

End Class
