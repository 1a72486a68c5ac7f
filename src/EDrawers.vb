' Manages cash drawer records tied to a point identified by IDPV and a numeric code. GetItemID
' finds a drawer by point and code and can create a missing one through AddItem. GetItem reads
' from the viewEDrawer view rather than the EDrawer table. Writes go through stored procedures fed
' by parallel name and value arrays, with the enum type sent as its number and the flags as 1 or
' 0. The returned timestamp is stored on the item for the next update or delete.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class EDrawers
	Inherits AnagBaseItemWithIntIDAndIntCode

	''' <summary>
	''' A class rather than a structure, so GetItem's defaults come from the property initialisers:
	''' a missing row gives ID -1, code -1 and type PC.
	''' </summary>
	Public Class EDrawer
		Public Property ID As Integer = -1
		Public Property IDPV As Integer = -1
		Public Property Tipo As Sydadex.Base.Enumerati.EDrawer_Tipo = Base.Enumerati.EDrawer_Tipo.PC
		Public Property Codice As Integer = -1
		Public Property Descrizione As String = String.Empty
		Public Property HasCashboxMonete As Boolean = False
		Public Property HasCashboxBanconote As Boolean = False
		Public Property Timestamp As Object = Nothing
	End Class

	Public Function GetItemID(Codice As Integer, IDPV As Integer, Optional MakeItem As Boolean = False) As Integer

		Dim SQLQuery As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", "IDEDrawer", "EDrawer", "IDPV", IDPV, "Codice", Codice)
		Dim ret As Object = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
		' No row and a NULL value both become -1, the same value used for an item without a row.
		Dim ItemID As Integer = If(ret Is Nothing = True OrElse IsDBNull(ret) = True, -1, CType(ret, Integer))
		If ItemID = -1 Then
			' A new drawer gets the default type and no cashboxes. For code 3 its description is
			' "Cassetto 3".
			If MakeItem = True Then
				Dim Item As New Anag.EDrawers.EDrawer
				Item.IDPV = IDPV
				Item.Codice = Codice
				Item.Descrizione = String.Format("Cassetto {0}", Codice)
				Call AddItem(Item)
				' Set by AddItem from the procedure's returned ID. With MakeItem False, a missing
				' drawer stays -1.
				ItemID = Item.ID
			End If
		End If
		Return ItemID

	End Function

	Public Function GetItem(IDEDrawer As Integer) As Anag.EDrawers.EDrawer

		Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewEDrawer", "IDEDrawer", IDEDrawer)
		Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLQuery, _DBConn, Data.CommandBehavior.SingleResult, 360)
		Dim Item As New Anag.EDrawers.EDrawer
		If dr.Read = True Then
			Item.ID = dr("IDEDrawer")
			Item.IDPV = dr("IDPV")
			' CodTipo is converted back to the enum implicitly, matching the number AddItem
			' stores.
			Item.Tipo = dr("CodTipo")
			Item.Codice = dr("Codice")
			Item.Descrizione = dr("Descrizione").ToString
			Item.HasCashboxMonete = dr("FLCashboxMonete")
			Item.HasCashboxBanconote = dr("FLCashboxBanconote")
			Item.Timestamp = dr("TimeStampCol")
		End If
		dr.Close()
		Return Item

	End Function

	Public Sub AddItem(ByRef Item As Anag.EDrawers.EDrawer)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsEDrawer", "@TimeStampCol", "@IDEDrawer")
		MyStoredProc.ParamNames = {"@IDPV", "@CodTipo", "@Codice", "@Descrizione", "@FLCashboxMonete", "@FLCashboxBanconote", "@TimeStampCol", "@IDEDrawer"}
		' ToString("D") writes the enum's underlying number as text, and each Boolean becomes 1 or
		' 0. The -1 and Nothing values fill the slots of the returned ID and timestamp.
		MyStoredProc.ParamValues = {Item.IDPV, Item.Tipo.ToString("D"), Item.Codice, Item.Descrizione, If(Item.HasCashboxMonete = True, 1, 0), If(Item.HasCashboxBanconote = True, 1, 0), Nothing, -1}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Item.ID = CType(MyStoredProc.IDFieldValue, Integer)
		Item.Timestamp = MyStoredProc.TimeStampFieldValue
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "EDrawers AddItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub UpdItem(ByRef Item As Anag.EDrawers.EDrawer)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdEDrawer", "@TimeStampCol", Nothing)
		MyStoredProc.ParamNames = {"@IDEDrawer", "@IDPV", "@CodTipo", "@Codice", "@Descrizione", "@FLCashboxMonete", "@FLCashboxBanconote", "@OriginalTimeStampCol", "@TimeStampCol"}
		' The last timestamp read for the item goes in as @OriginalTimeStampCol, and the new one
		' is read back into Timestamp on the next line.
		MyStoredProc.ParamValues = {Item.ID, Item.IDPV, Item.Tipo.ToString("D"), Item.Codice, Item.Descrizione, If(Item.HasCashboxMonete = True, 1, 0), If(Item.HasCashboxBanconote = True, 1, 0), Item.Timestamp, Nothing}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Item.Timestamp = MyStoredProc.TimeStampFieldValue
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "EDrawers UpdItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub DelItem(ByRef Item As Anag.EDrawers.EDrawer)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelEDrawer", Nothing, Nothing)
		MyStoredProc.ParamNames = {"@IDEDrawer", "@TimeStampCol"}
		MyStoredProc.ParamValues = {Item.ID, Item.Timestamp}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "EDrawers DelItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub New(DBParams As DBParams)
		' The base receives the same table, view and column names this class uses in its own
		' queries.
		Call MyBase.New(DBParams, "EDrawer", "viewEDrawer", "IDEDrawer", "Codice", {"IDEDrawer"})
	End Sub

End Class
