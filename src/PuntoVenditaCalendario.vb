Imports Sydadex.DB.SqlServer.MSSqlServer


Public Class PuntoVenditaCalendario
	Inherits AnagBase

	Public Enum Stato
		None
		Chiuso
		DatiVenditaOK
	End Enum

	''' <summary>
	''' Returns True only when the first row for that date has FLDCImportato set; no row or NULL
	''' gives False. The filter is on the date only, written as an eight-digit year-month-day
	''' literal so it does not depend on server language settings.
	''' </summary>
	Public Function CheckImportedDC(Data As Date) As Boolean

		Dim sSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3:yyyyMMdd}'", _
																			"FLDCImportato", _
																			"PuntoVendita_Calendario", _
																			"Data", _
																			Data)

		Dim obj As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)

		Return (Not obj Is Nothing AndAlso Not IsDBNull(obj) AndAlso CType(obj, Boolean))

	End Function

	''' <summary>
	''' Stores the flag as 1 or 0 on the row for that point of sale and date. If no such row exists,
	''' nothing changes.
	''' </summary>
	Public Sub SetGiornoChisura(IDPV As Integer, Data As Date, FLGiornoChiusura As Boolean)

		Dim sSQL As String

		sSQL = String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4} And {5} = '{6:yyyyMMdd}'", _
															"PuntoVendita_Calendario", _
															"FLGiornoChiusura", If(FLGiornoChiusura, 1, 0), _
															"IDPV", IDPV, _
															"Data", Data)

		_MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

	End Sub

	Public Function YearsList(Optional IDPV As Integer = -1) As DataTable

		Dim Rows As DataRowCollection, dt As DataTable, sSQL As String

		sSQL = String.Format("SELECT DISTINCT DATEPART(yy, {0}) AS {1} FROM {2}", _
																	"Data", _
																	"Anno", _
																	"PuntoVendita_Calendario")

		' -1 means the years of all points of sale are listed.
		If IDPV <> -1 Then
			sSQL &= String.Format(" WHERE {0} = {1}", "IDPV", IDPV)
		End If

		sSQL &= String.Format(" ORDER BY DATEPART(yy, {0}) DESC", "Data")

		dt = _MSSqlServer.GetDataTable(sSQL, _DBConn, "Anno", 360, Nothing)

		Rows = dt.Rows

		' Rows.Find needs a primary key, here the Anno column named in GetDataTable. The current
		' year is appended if missing, so it appears at the end rather than in descending order.
		If Rows.Find(Now.Date.Year) Is Nothing Then
			Rows.Add(New Object() {Now.Date.Year})
		End If

		Return dt

	End Function

	''' <summary>
	''' The stored procedure builds the rows for one point of sale and one year.
	''' </summary>
	Public Function GetCalendarioPV(IDPV As Integer, Anno As Integer) As DataTable

		Dim SPDB As SqlDBStoredProc

		SPDB = New SqlDBStoredProc("uspGetCalendarioPuntoVendita", Nothing, Nothing)
		SPDB.ParamNames = New String() {"@IDPV", "@Anno"}
		SPDB.ParamValues = New Object() {IDPV, Anno}

		Return _MSSqlServer.GetDataTable(SPDB, _DBConn, Nothing, Nothing, True, Nothing)

	End Function

	Public Sub New(DBParams As DBParams)

		MyBase.New(DBParams, _
				"PuntoVendita_Calendario", _
				"PuntoVendita_Calendario", _
				New String() {})

	End Sub
End Class
