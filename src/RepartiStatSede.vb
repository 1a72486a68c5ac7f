Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

''' <summary>
''' Each instance holds its own open connection in _DBConn until Dispose, and CheckItem requires
''' codes to be unique across the whole RepartoStatSede table rather than per IDPV.
''' </summary>
Public Class RepartiStatSede
    Implements IDisposable

    Private _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' Counts rows with the trimmed code, with quotes doubled. For an existing item its own row is
    ''' excluded, so re-saving item 4 with its unchanged code "B2" counts 0 and passes, while a new
    ''' item (-1) with "B2" counts 1 and fails.
    ''' </summary>
    Private Function CheckUniqueItemCod(Codice As String, ItemID As Integer) As Boolean
        Dim SQL As String
        If ItemID = -1 Then
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", "RepartoStatSede", Codice.Trim.Replace("'", "''"))
        Else
            SQL = String.Format("SELECT COUNT(*) FROM {0} WHERE IDRepStatSede <> {1} AND Codice = '{2}'",
                                 "RepartoStatSede", ItemID, Codice.Trim.Replace("'", "''"))
        End If
        Return CInt(New MSSqlServer().ExecuteScalar(SQL, _DBConn)) = 0
    End Function

#Region "Property"
    ''' <summary>
    ''' gets REPARTI STATISTICI SEDE data 
    ''' </summary>
    Public Function GetItem(IDRepStatPV As Integer) As RepartoStatSede
        Dim SQL As String
        Dim rec As SqlClient.SqlDataReader
        Dim Item As New RepartoStatSede

        ' The argument is matched against IDRepStatSede, and defaults are set first, so a missing
        ' row returns an item with ID -1.
        SQL = String.Format("SELECT * FROM {0} WHERE IDRepStatSede = {1}", "RepartoStatSede", IDRepStatPV)
        rec = New MSSqlServer().ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
        Item.SetDefault()
        If rec.Read Then
            Item.ID = rec.Item("IDRepStatSede")
            Item.Codice = rec.Item("Codice").ToString
            Item.Descrizione = rec.Item("Descrizione").ToString
            Item.TimeStamp = rec.Item("TimeStampCol")
        End If
        rec.Close()

        Return Item
    End Function

    ''' <summary>
    ''' rapresenta il tabellato REPARTI STATISTICI SEDE 
    ''' </summary>
    Public Structure RepartoStatSede
        Dim ID As Integer
        Dim Codice As String
        Dim Descrizione As String
        Dim TimeStamp As Object

        Public Sub SetDefault()
            ID = -1
            Codice = [String].Empty
            Descrizione = [String].Empty
            TimeStamp = Nothing
        End Sub
    End Structure
#End Region

    Public Sub AddItem(ByRef Item As RepartoStatSede)
        Dim SP As MSSqlServer.SqlDBStoredProc

        ' Add Log Entry
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("Insert Reparto Statistico Sede: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        SP = New MSSqlServer.SqlDBStoredProc("uspInsRepStatSede", "@TimeStampCol", "@IDRepStatSede")
        With SP
            .ParamNames = {"@Codice", "@Descrizione", "@TimeStampCol", "@IDRepStatSede"}
            ' ParamValues follow ParamNames by position. The constructor names @TimeStampCol and
            ' @IDRepStatSede as the outputs read back through TimeStampFieldValue and
            ' IDFieldValue.
            .ParamValues = {Item.Codice, Item.Descrizione, Nothing, Item.ID}
        End With

        ' execute stored procedure
        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        ' This ByRef write-back is how GetItemID learns the ID of an item it has just created.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RepartoStatSede)
        Dim SP As MSSqlServer.SqlDBStoredProc

        ' Add Log Entry
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("Update Reparto Statistico Sede: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        SP = New MSSqlServer.SqlDBStoredProc("uspUpdRepStatSede", "@TimeStampCol", Nothing)
        With SP
            .ParamNames = {"@IDRepStatSede", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
            ' Item.TimeStamp goes out as @OriginalTimeStampCol and is then replaced by the
            ' returned @TimeStampCol, so the caller's copy holds the current version for a later
            ' UpdItem or DelItem.
            .ParamValues = {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Nothing}
        End With

        ' execute stored procedure
        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As RepartoStatSede)
        Dim SP As MSSqlServer.SqlDBStoredProc

        ' Add Log Entry
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("Delete Reparto Statistico Sede: '{0} - {1}'", Item.Codice, Item.Descrizione), Nothing, Nothing)

        SP = New MSSqlServer.SqlDBStoredProc("uspDelRepStatSede", Nothing, Nothing)
        With SP
            .ParamNames = {"@IDRepStatSede", "@TimeStampCol"}
            ' Only the ID and the current timestamp are sent, and nothing comes back.
            .ParamValues = {Item.ID, Item.TimeStamp}
        End With

        ' execute stored procedure
        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)
    End Sub

    ''' <summary>
    ''' The lookup uses Codice alone across the whole table. With MakeItem True, a missing code such
    ''' as "7" is inserted as "Reparto 7" and its new ID returned; otherwise the result is -1.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, Codice As String, Optional MakeItem As Boolean = False) As Integer
        Dim SQL As String
        Dim tmpObj As Object
        Dim res As Integer = -1 ' errore

        ' cerca in tabellato
        SQL = String.Format("SELECT {0} FROM {1} WHERE Codice = '{2}'", "IDRepStatSede", "RepartoStatSede", Replace(Codice, "'", "''"))
        tmpObj = New MSSqlServer().ExecuteScalar(SQL, _DBConn)
        If Not tmpObj Is Nothing Then res = CInt(tmpObj)

        If res = -1 Then
            If MakeItem Then
                Dim newItem As RepartoStatSede

                newItem.SetDefault()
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

    Public Function CheckItem(ByRef Item As RepartoStatSede) As CheckItemResult

        ' Checks stop at the first failure. So the uniqueness query runs only for a non-empty
        ' Codice, and a duplicate code with no description reports CodiceNonUnivoco.
        If String.IsNullOrEmpty(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function


    ''' <summary>
    ''' Reads from viewRepartoStatSede rather than the table. Fields are joined with commas, with
    ''' Nothing or an empty array meaning *, and Filter and Sort are appended verbatim after WHERE
    ''' and ORDER BY; for example, Filter "Codice LIKE 'A%'" gives ... WHERE Codice LIKE 'A%'.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As DataTable
        Dim SQL As String

        ' costruisce query
        SQL = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SQL = String.Format(SQL, "*", "viewRepartoStatSede")
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), "viewRepartoStatSede")
        End If
        If Not String.IsNullOrEmpty(Filter) Then
            SQL = SQL & " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            SQL = SQL & " ORDER BY " & Sort
        End If

        Return New MSSqlServer().GetDataTable(SQL, _DBConn, "IDRepStatSede", 360, Nothing)
    End Function


    Sub New(DBParams As MSSqlServer.DBParams)
        ' Opens the connection that every method on this instance shares, and it stays open until
        ' Dispose.
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposedValue guard turns repeated Dispose calls into no-ops. An open connection is
        ' closed before it is disposed and set to Nothing.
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
        ' Tells the garbage collector that cleanup is done, so no finalization is needed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
