Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

''' <summary>
''' Each instance opens its own connection in New and keeps it in _DBConn for every query until
''' Dispose. The methods create a fresh MSSqlServer helper on each call, but all of them share that
''' connection.
''' </summary>
Public Class RepartiStatPV
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' Codes are unique per IDPV and are compared after trimming, with single quotes doubled so
    ''' that a code like O'K becomes 'O''K' in the query text. For an existing item its own row is
    ''' excluded: if row 7 in PV 3 holds "A1", checking item 7 with "A1" counts 0 and passes, while
    ''' a new item (-1) counts 1 and fails.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Long, IDPV As Integer) As Boolean
        Dim SQL As String
        If ItemID = -1 Then
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND Codice = '{2}'", "RepartoStatPV", IDPV, Codice.Trim.Replace("'", "''"))
        Else
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDPV = {1} AND IDRepStatPV <> {2} AND Codice = '{3}'",
                                 "RepartoStatPV", IDPV, ItemID, Codice.Trim.Replace("'", "''"))
        End If
        Return CInt(New MSSqlServer().ExecuteScalar(SQL, _DBConn)) = 0
    End Function

#Region "Property"
    ''' <summary>
    ''' gets REPARTI STATISTICI PV data 
    ''' </summary>
    Public Function GetItem(IDRepStatPV As Long) As RepartoStatPV
        Dim SQL As String
        Dim rec As SqlClient.SqlDataReader
        Dim Item As New RepartoStatPV

        SQL = String.Format("SELECT * FROM {0} WHERE IDRepStatPV = {1}", "RepartoStatPV", IDRepStatPV)
        rec = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
        ' Defaults are set before Read, so a missing row returns an item with ID -1.
        Item.SetDefault()
        If rec.Read Then
            Item.ID = rec.Item("IDRepStatPV")
            Item.IDPV = rec.Item("IDPV")
            Item.IDRepStatSede = rec.Item("IDRepStatSede")
            Item.Codice = rec.Item("Codice").ToString
            Item.Descrizione = rec.Item("Descrizione").ToString
            Item.TimeStamp = rec.Item("TimeStampCol")
        End If
        rec.Close()

        Return Item
    End Function

    ''' <summary>
    ''' rapresenta il tabellato REPARTI STATISTICI PV 
    ''' </summary>
    Public Structure RepartoStatPV
        Dim ID As Long
        Dim IDPV As Integer
        Dim IDRepStatSede As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            IDPV = -1
            IDRepStatSede = -1
            Codice = [String].Empty
            Descrizione = [String].Empty
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

    Public Sub AddItem(ByRef Item As RepartoStatPV)
        Dim SP As MSSqlServer.SqlDBStoredProc

        ' Add Log Entry
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("Insert Reparto Statistico PV: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        SP = New MSSqlServer.SqlDBStoredProc("uspInsRepStatPV", "@TimeStampCol", "@IDRepStatPV")
        With SP
            .ParamNames = {"@IDPV", "@IDRepStatSede", "@Codice", "@Descrizione", "@TimeStampCol", "@IDRepStatPV"}
            ' Values line up with ParamNames by position. @TimeStampCol and @IDRepStatPV, which
            ' the constructor names, come back through TimeStampFieldValue and IDFieldValue.
            .ParamValues = {Item.IDPV, Item.IDRepStatSede, Item.Codice, Item.Descrizione, Nothing, Item.ID}
        End With

        ' execute stored procedure
        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        ' These values are written back into the ByRef structure, so the caller's copy and
        ' GetItemID get the new row's ID and version.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RepartoStatPV)
        Dim SP As MSSqlServer.SqlDBStoredProc

        ' Add Log Entry
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("Update Reparto Statistico PV: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        SP = New MSSqlServer.SqlDBStoredProc("uspUpdRepStatPV", "@TimeStampCol", Nothing)
        With SP
            .ParamNames = {"@IDRepStatPV", "@IDPV", "@IDRepStatSede", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
            ' The version held in Item.TimeStamp is sent as @OriginalTimeStampCol. The fresh one
            ' returned in @TimeStampCol replaces it below, ready for the next UpdItem or DelItem.
            .ParamValues = {Item.ID, Item.IDPV, Item.IDRepStatSede, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}
        End With

        ' execute stored procedure
        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As RepartoStatPV)
        Dim SP As MSSqlServer.SqlDBStoredProc

        ' Add Log Entry
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("Delete Reparto Statistico PV: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        SP = New MSSqlServer.SqlDBStoredProc("uspDelRepStatPV", Nothing, Nothing)
        With SP
            .ParamNames = {"@IDRepStatPV", "@TimeStampCol"}
            ' The delete sends only the ID and the current timestamp, and nothing is read back.
            .ParamValues = {Item.ID, Item.TimeStamp}
        End With

        ' execute stored procedure
        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)
    End Sub

    ''' <summary>
    ''' The lookup matches on both IDPV and Codice, so the same code in two PVs resolves to two
    ''' different IDs. With MakeItem True, a missing code is inserted under that IDPV as "Reparto
    ''' &lt;code&gt;" and its new ID returned; otherwise the result is -1.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, Codice As String, Optional MakeItem As Boolean = False) As Long
        Dim SQL As String
        Dim tmpObj As Object
        Dim res As Long = -1 ' errore

        ' cerca in tabellato
        SQL = String.Format("SELECT {0} FROM {1} WHERE IDPV = {2} AND Codice = '{3}'", "IDRepStatPV", "RepartoStatPV", IDPV, Replace(Codice, "'", "''"))
        tmpObj = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        If Not tmpObj Is Nothing Then res = CInt(tmpObj)

        If res = -1 Then
            If MakeItem Then
                Dim newItem As RepartoStatPV

                newItem.SetDefault()
                newItem.IDPV = IDPV
                newItem.Codice = Codice.ToString
                newItem.Descrizione = "Reparto " & Codice
                AddItem(newItem)
                res = newItem.ID
            End If
        End If

        Return res
    End Function

    Public Enum CheckItemResult
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum

    Public Function CheckItem(ByRef Item As RepartoStatPV) As CheckItemResult

        ' Checks run in order and stop at the first failure. The uniqueness query is skipped when
        ' Codice is empty, and an item with a duplicate code and an empty description reports
        ' CodiceNonUnivoco.
        If String.IsNullOrEmpty(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID, Item.IDPV) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function

    ''' <summary>
    ''' Filter and Sort are appended as raw SQL fragments after WHERE and ORDER BY. For example,
    ''' Fields {"Codice","Descrizione"}, Filter "IDPV = 3" and Sort "Codice" build SELECT
    ''' Codice,Descrizione FROM RepartoStatPV WHERE IDPV = 3 ORDER BY Codice; Nothing or an empty
    ''' Fields selects *.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQL As String

        ' costruisce query
        SQL = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQL = String.Format(SQL, "*", "RepartoStatPV")
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), "RepartoStatPV")
        End If
        If Not String.IsNullOrEmpty(Filter) Then
            SQL = SQL & " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            SQL = SQL & " ORDER BY " & Sort
        End If

        Return New MSSqlServer().GetDataTable(SQL, _DBConn, "IDRepStatPV", 360, Nothing)
    End Function


    Sub New(DBParams As MSSqlServer.DBParams)
        ' The connection opened here stays open for the life of the instance and is released only
        ' by Dispose.
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes a second Dispose call do nothing. On the first call, the connection
        ' is closed if open, then disposed and cleared.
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

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' SuppressFinalize is called after cleanup, so the garbage collector does no finalization
        ' work for this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
