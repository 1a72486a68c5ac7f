Imports Sydadex.DB.SqlServer.MSSqlServer


Public Class RegCassaRiepiloghiIVA
	Inherits AnagBaseItemWithInt64ID

	''' <summary>
	''' Finds the row for one IDRegCassaEOD and Aliquota pair and returns -1 when there is none. TOP
	''' 1 keeps the result to a single ID if duplicates exist.
	''' </summary>
	Public Overloads Function GetItemID(IDRegCassaEOD As Int64, Aliquota As Decimal) As Int64

		Dim sSQL As String, obj As Object

		' The rate is formatted with the invariant culture, so 22.5 is written as 22.5 and not
		' 22,5, which the SQL literal would misread.
		sSQL = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", _
																		"IDRegCassaRiepilogoIVA", "RegistratoreCassa_RiepilogoIVA", _
																		"IDRegCassaEOD", IDRegCassaEOD, _
																		"Aliquota", Aliquota.ToString(Globalization.CultureInfo.InvariantCulture))

		obj = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)

		If Not obj Is Nothing AndAlso Not IsDBNull(obj) Then Return CType(obj, Int64)

		Return -1

	End Function

	Public Function GetItem(IDRegCassaRiepilogoIVA As Int64) As RegCassaRiepilogoIVA

		Dim sSQL As String

		sSQL = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
													"RegistratoreCassa_RiepilogoIVA", _
													"IDRegCassaRiepilogoIVA", IDRegCassaRiepilogoIVA)

		With _MSSqlServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)

			' Defaults come first, so an ID with no row returns ID -1. The reader is closed in
			' Finally even if a conversion fails.
			GetItem.SetDefault()

			Try
				If .Read Then

					GetItem.ID = .Item("IDRegCassaRiepilogoIVA")
					GetItem.IDRegCassaEOD = .Item("IDRegCassaEOD")
					GetItem.Aliquota = .Item("Aliquota")
					GetItem.Imponibile = .Item("Imponibile")
					GetItem.Imposta = .Item("Imposta")
					GetItem.Totale = .Item("Totale")
					GetItem.TimeStamp = .Item("TimeStampCol")

				End If
			Finally
				.Close()
			End Try

		End With

	End Function

	Public Sub AddItem(ByRef Item As RegCassaRiepilogoIVA)

		Dim SPDB As SqlDBStoredProc

		' The last two names mark the timestamp and ID slots that are read back after the call.
		' The Nothing and -1 values in ParamValues only fill them.
		SPDB = New SqlDBStoredProc("uspInsRegCassaRiepilogoIVA", "@TimeStampCol", "@IDRegCassaRiepilogoIVA")

		With Item
			SPDB.ParamNames = New String() _
				{"@IDRegCassaEOD", "@Aliquota", "@Imponibile", "@Imposta", "@Totale", _
				 "@TimeStampCol", "@IDRegCassaRiepilogoIVA"}
			SPDB.ParamValues = New Object() _
				{.IDRegCassaEOD, .Aliquota, .Imponibile, .Imposta, .Totale, _
				 Nothing, -1}
		End With

		_MSSqlServer.ExecStoredProcedure(SPDB, _DBConn, ReturnValueType.None, 360)

		' IDFieldValue is converted to Long because the ID is Int64. Item is ByRef, so the caller
		' receives the new ID and timestamp.
		Item.ID = CLng(SPDB.IDFieldValue)
		Item.TimeStamp = SPDB.TimeStampFieldValue

		[Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Default, "RegCassaRiepiloghiIVA AddItem", SPDB.ParamNames, SPDB.ParamValues, Nothing)

	End Sub

	Public Sub UpdItem(ByRef Item As RegCassaRiepilogoIVA)

		Dim SPDB As SqlDBStoredProc

		SPDB = New SqlDBStoredProc("uspUpdRegCassaRiepilogoIVA", "@TimeStampCol", Nothing)

		With Item
			SPDB.ParamNames = New String() _
				{"@IDRegCassaRiepilogoIVA", "@IDRegCassaEOD", "@Aliquota", "@Imponibile", "@Imposta", "@Totale", _
				 "@OriginalTimeStampCol", "@TimeStampCol"}
			' The loaded timestamp goes in as @OriginalTimeStampCol and the new one is read back,
			' so Item.TimeStamp must be current before the call.
			SPDB.ParamValues = New Object() _
				{.ID, .IDRegCassaEOD, .Aliquota, .Imponibile, .Imposta, .Totale, _
				 .TimeStamp, Nothing}
		End With

		_MSSqlServer.ExecStoredProcedure(SPDB, _DBConn, ReturnValueType.None, 360)

		Item.TimeStamp = SPDB.TimeStampFieldValue

		[Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Default, "RegCassaRiepiloghiIVA UpdItem", SPDB.ParamNames, SPDB.ParamValues, Nothing)

	End Sub

	''' <summary>
	''' Sets FLEsportato to 1 by ID. This class offers no way to clear it again, and an unknown ID
	''' changes nothing.
	''' </summary>
	Public Sub SetExportFlag(IDRegCassaRiepilogoIVA As Int64)

		Dim sSQL As String

		sSQL = String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", _
															"RegistratoreCassa_RiepilogoIVA", _
															"FLEsportato", _
															"IDRegCassaRiepilogoIVA", IDRegCassaRiepilogoIVA)

		_MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

	End Sub

	Public Sub New(DBParams As DBParams)

		' The base receives the table, the view, the ID column and the list of key columns.
		MyBase.New(DBParams, _
								"RegistratoreCassa_RiepilogoIVA", _
								"viewRegistratoreCassa_RiepilogoIVA", _
								"IDRegCassaRiepilogoIVA", _
								New String() {"IDRegCassaRiepilogoIVA"})

	End Sub

	''' <summary>
	''' Being a structure, it relies on the ByRef parameters of AddItem and UpdItem to carry ID and
	''' TimeStamp back to the caller.
	''' </summary>
	Public Structure RegCassaRiepilogoIVA
		Public ID As Long
		Public IDRegCassaEOD As Long
		Public Aliquota As Decimal
		Public Imponibile As Decimal
		Public Imposta As Decimal
		Public Totale As Decimal
		Public TimeStamp As Object

		''' <summary>
		''' ID and IDRegCassaEOD set to -1 mark a row that is not saved or was not found, as
		''' GetItemID and GetItem return.
		''' </summary>
		Public Sub SetDefault()
			ID = -1
			IDRegCassaEOD = -1
			Aliquota = 0D
			Imponibile = 0D
			Imposta = 0D
			Totale = 0D
			TimeStamp = Nothing
		End Sub
	End Structure
End Class
