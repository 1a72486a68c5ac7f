' Records which Excel column feeds which import field for each import header, in
' ImpExcelMapColonna. Mappings are written one at a time through a stored procedure or in bulk
' from a DataTable, and cleared per header with a DELETE. GetItemCode reads them back through a
' per-header cache, which every write or clear discards.
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer

Public Class ImpExcelMapColonne
	Inherits AnagBase

#Region "Structures"

	Public Structure ImpExcelMapColonna
		Public IDImpExcelTestata As Integer
		Public CodColonna As String
		Public NomeColonna As String
		Public NumColonna As Short
		Public CodInfoAnagExcel As String
		Public TimeStamp As Object


		Public Sub SetDefault()

			Me.IDImpExcelTestata = -1
			Me.CodColonna = String.Empty
			Me.NomeColonna = String.Empty
			Me.NumColonna = 0
			Me.CodInfoAnagExcel = String.Empty
			Me.TimeStamp = Nothing
		End Sub
	End Structure

#End Region

	''' <summary>
	''' Cache from CodInfoAnagExcel to CodColonna of the header _htMapsID, filled by GetItemCode
	''' and dropped by Clear and AddItem.
	''' </summary>
	Private _htMaps As Hashtable
	Private _htMapsID As Integer

	''' <summary>
	''' Reloads the cache only when it is empty or holds another header, so consecutive lookups on
	''' header 5 run one query and a lookup on header 6 replaces the cache. Only rows with a
	''' non-empty CodInfoAnagExcel are loaded, and an unknown key returns an empty string.
	''' </summary>
	Public Function GetItemCode(ByVal IDImpExcelTestata As Integer, ByVal CodInfoAnagExcel As String) As String
		Dim strSQL As String
		Dim objCol As Object

		If _htMaps Is Nothing OrElse _htMapsID <> IDImpExcelTestata Then
			strSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} <> ''", _
								   String.Join(",", {"CodColonna", "CodInfoAnagExcel"}), _
								   "ImpExcelMapColonna", _
								   "IDImpExcelTestata", IDImpExcelTestata, _
								   "CodInfoAnagExcel")

			_htMaps = New MSSqlServer().GetHashTable(strSQL, "CodInfoAnagExcel", "CodColonna", _DBConn)
			_htMapsID = IDImpExcelTestata
		End If

		objCol = _htMaps(CodInfoAnagExcel)

		If Not (objCol Is Nothing) Then
			Return objCol.ToString
		Else
			Return String.Empty
		End If
	End Function

	''' <summary>
	''' A Nothing table is ignored. One structure is reset with SetDefault for each row, and each
	''' AddItem discards the cache.
	''' </summary>
	Public Sub AddItems(ByVal IDImpExcelTestata As Integer, ByVal Items As DataTable)
		Dim objMap As ImpExcelMapColonna

		If Not (Items Is Nothing) Then

			objMap = New ImpExcelMapColonna

			For Each Row As DataRow In Items.Rows
				objMap.SetDefault()
				objMap.IDImpExcelTestata = IDImpExcelTestata
				objMap.NomeColonna = Row("NomeColonna").ToString
				objMap.CodColonna = Row("CodColonna").ToString
				objMap.NumColonna = Row("NumColonna")
				objMap.CodInfoAnagExcel = Row("CodInfoAnagExcel").ToString
				Me.AddItem(objMap)
			Next
		End If
	End Sub

	''' <summary>
	''' Removes all mappings of the header and discards the cache, whichever header it held.
	''' </summary>
	Public Sub Clear(ByVal IDImpExcelTestata As Integer)
		Dim strSQL As String

		strSQL = String.Format("DELETE FROM {0} WHERE {1} = {2}",
							   "ImpExcelMapColonna",
							   "IDImpExcelTestata", IDImpExcelTestata)

		Call New MSSqlServer().ExecuteNonQuery(strSQL, _DBConn, 30)
		_htMaps = Nothing
	End Sub

	''' <summary>
	''' Only the timestamp is an output parameter; the row has no generated ID to read back.
	''' </summary>
	Public Sub AddItem(ByRef Item As ImpExcelMapColonna)
		Dim objMSSQLStoredProc As MSSqlServer.SqlDBStoredProc

		objMSSQLStoredProc = New MSSqlServer.SqlDBStoredProc("uspInsImpExcelMapColonna", _
															 "@TimeStampCol", _
															 Nothing)
		objMSSQLStoredProc.ParamNames = {"@IDImpExcelTestata", "@CodColonna", "@NomeColonna", "@NumColonna", "@CodInfoAnagExcel", "@TimeStampCol"}
		objMSSQLStoredProc.ParamValues = {Item.IDImpExcelTestata, Item.CodColonna, Item.NomeColonna, Item.NumColonna, Item.CodInfoAnagExcel, Nothing}

		Call New MSSqlServer().ExecStoredProcedure(objMSSQLStoredProc, _DBConn, MSSqlServer.ReturnValueType.None, 360)

		Item.TimeStamp = objMSSQLStoredProc.TimeStampFieldValue
		_htMaps = Nothing
	End Sub

	Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

		MyBase.New(DBParams, "ImpExcelMapColonna", "ImpExcelMapColonna", {"CodColonna"})
	End Sub
   End Class
