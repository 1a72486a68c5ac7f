' Keeps supplier depots of the Fornitore_Depositi table, each bound to a supplier by IDFornitore
' and carrying a list of department IDs. GetItemID looks a depot up by supplier and code and can
' create it through AddItem. GetItem reads one row into the FornDeposito structure. The department
' list is stored as one pipe-separated string, joined on every write and split on read. The row
' timestamp returned by each insert or update is kept on the item for the next update or delete.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class FornDepositi
	Inherits AnagBaseItemWithIntIDAndStrCode

	Public Structure FornDeposito
		Public ID As Integer
		Public IDFornitore As Integer
		Public Codice As String
		Public Descrizione As String
		Public IDReparti As String()
		Public Nota As String
        Public TimeStamp As Object
        Public Sub SetDefault()
            ID = -1
            IDFornitore = -1
            Codice = String.Empty
            Descrizione = String.Empty
            ' An empty array gives String.Join in AddItem and UpdItem a list to join, and it joins
            ' to an empty string.
            IDReparti = {}
            Nota = String.Empty
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Function GetItemID(IDFornitore As Integer, Codice As String, MakeItem As Boolean) As Integer

		' Each single quote in the code is doubled so a code such as A'1 stays inside the quoted
		' literal. TOP 1 makes the lookup return one ID even if several rows share supplier and
		' code.
		Dim SQLQuery As String = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}'", "IDDepositoForn", "Fornitore_Depositi", "IDFornitore", IDFornitore, "Codice", Replace(Codice, "'", "''"))
		Dim ret As Object = _MSSqlServer.ExecuteScalar(SQLQuery, _DBConn)
		' No row and a NULL value both map to -1, which is also what a missing depot returns when
		' MakeItem is False.
		Dim ItemID As Integer = If(ret Is Nothing = True OrElse IsDBNull(ret) = True, -1, CType(ret, Integer))
		If ItemID = -1 Then
			If MakeItem = True Then
                Dim deposito As New FornDeposito()
                deposito.SetDefault()
				deposito.IDFornitore = IDFornitore
                deposito.Codice = Codice.ToString
                ' For code A1 the new depot is described as "Deposito A1", with no departments and
                ' an empty note.
                deposito.Descrizione = "Deposito " & Codice
				Call AddItem(deposito)
				ItemID = deposito.ID
			End If
		End If
		Return ItemID

	End Function

	Public Function GetItem(IDDepositoForn As Integer) As Anag.FornDepositi.FornDeposito

		Dim SQLQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "Fornitore_Depositi", "IDDepositoForn", IDDepositoForn)
		Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQLQuery, _DBConn, Data.CommandBehavior.SingleResult, 360)
        ' Nothing zeroes the structure, and SetDefault then gives ID -1, the result returned when
        ' no row matches.
        Dim Item As Anag.FornDepositi.FornDeposito = Nothing
        Item.SetDefault()
		If dr.Read = True Then
			Item.ID = dr("IDDepositoForn")
			Item.IDFornitore = dr("IDFornitore")
			Item.Descrizione = dr("Descrizione").ToString
			Item.Codice = dr("Codice").ToString
			' An empty column splits into one empty string, not the empty array SetDefault sets,
			' while 3|7 becomes {"3","7"}.
			Item.IDReparti = dr("IDReparti").ToString.Split("|")
			Item.Nota = dr("Nota").ToString
			Item.TimeStamp = dr("TimeStampCol")
		End If
		dr.Close()
		Return Item

	End Function

	Public Sub AddItem(ByRef Item As Anag.FornDepositi.FornDeposito)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsDepositoForn", "@TimeStampCol", "@IDDepositoForn")
		MyStoredProc.ParamNames = {"@IDFornitore", "@Descrizione", "@Codice", "@IDReparti", "@Nota", "@TimeStampCol", "@IDDepositoForn"}
		' Values line up with ParamNames by position, so reordering one array means reordering the
		' other. Nothing and -1 fill the two returned slots.
		MyStoredProc.ParamValues = {Item.IDFornitore, Item.Descrizione, Item.Codice, String.Join("|", Item.IDReparti), Item.Nota, Nothing, -1}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Item.ID = CType(MyStoredProc.IDFieldValue, Integer)
		Item.TimeStamp = MyStoredProc.TimeStampFieldValue
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "FornDepositi AddItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub UpdItem(ByRef Item As Anag.FornDepositi.FornDeposito)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdDepositoForn", "@TimeStampCol", Nothing)
		MyStoredProc.ParamNames = {"@IDDepositoForn", "@IDFornitore", "@Descrizione", "@Codice", "@IDReparti", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
		' The current timestamp is sent as @OriginalTimeStampCol, and the fresh one is read back
		' below.
		MyStoredProc.ParamValues = {Item.ID, Item.IDFornitore, Item.Descrizione, Item.Codice, String.Join("|", Item.IDReparti), Item.Nota, Item.TimeStamp, Nothing}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Item.TimeStamp = MyStoredProc.TimeStampFieldValue
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "FornDepositi UpdItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Sub DelItem(ByRef Item As Anag.FornDepositi.FornDeposito)

		Dim MyStoredProc As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelDepositoForn", Nothing, Nothing)
		MyStoredProc.ParamNames = {"@IDDepositoForn", "@TimeStampCol"}
		MyStoredProc.ParamValues = {Item.ID, Item.TimeStamp}
		Call _MSSqlServer.ExecStoredProcedure(MyStoredProc, _DBConn, ReturnValueType.None, 360)
		Call [Shared].Log.WriteSPLog([Shared].Log.LevelType.Information, [Shared].Log.LoggerType.Tech, "FornDepositi DelItem", MyStoredProc.ParamNames, MyStoredProc.ParamValues, Nothing)

	End Sub

	Public Enum CheckItemResult
		OK = 0
		CodiceObbligatorio = 1
		CodiceNonUnivoco = 2
		DescrizioneObbligatoria = 3
	End Enum
	''' <summary>
	''' Unlike ContiCorrente, the code is always required here. The first failing check is returned.
	''' </summary>
	Public Function CheckItem(ByRef Item As Anag.FornDepositi.FornDeposito) As Anag.FornDepositi.CheckItemResult

		If String.IsNullOrEmpty(Item.Codice) = True Then Return Anag.FornDepositi.CheckItemResult.CodiceObbligatorio
		If CheckUniqueItemCod(Item.Codice, Item.ID) = False Then Return Anag.FornDepositi.CheckItemResult.CodiceNonUnivoco
		If String.IsNullOrEmpty(Item.Descrizione) = True Then Return Anag.FornDepositi.CheckItemResult.DescrizioneObbligatoria
		Return Anag.FornDepositi.CheckItemResult.OK

	End Function

	Public Sub New(DBParams As DBParams)

		' Call the MyBase
		MyBase.New(DBParams, "Fornitore_Depositi", "Fornitore_Depositi", "IDDepositoForn", "Codice", {"IDDepositoForn"})

	End Sub

End Class
