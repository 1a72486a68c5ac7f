Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Base

''' <summary>
''' Copies rows of the RepartiCassa table to and from RepartoCassa values through _MSSqlServer on
''' _DBConn, using -1 for an ID or code with no stored row behind it.
''' </summary>
Public Class RepartiCassa
    Inherits AnagBaseItemWithIntIDAndIntCode


    ''' <summary>
    ''' gets REPARTI CASSA data 
    ''' </summary>
    Public Function GetItemCodiceCassa(IDRepartoCassa As Integer) As String
        Dim SQL As String
        Dim tmpObj As Object

        ' dato su reparto
        SQL = String.Format("Select TOP 1 {0} FROM {1} WHERE {2} = {3}", "CodiceCassa", "RepartiCassa", "IDRepartoCassa", IDRepartoCassa)
        ' A Nothing result returns String.Empty, and a found code is returned with its surrounding
        ' spaces trimmed.
        tmpObj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        If Not tmpObj Is Nothing Then
            Return tmpObj.ToString.Trim
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' gets REPARTI CASSA data 
    ''' </summary>
    Public Function GetItemIDBancoBilancia(IDRepartoCassa As Integer) As Integer
        Dim SQL As String
        Dim tmpObj As Object

        ' dato su reparto
        SQL = String.Format("Select TOP 1 {0} FROM {1} WHERE {2} = {3}", "IDBancoBilancia", "RepartiCassa", "IDRepartoCassa", IDRepartoCassa)
        tmpObj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        If Not tmpObj Is Nothing Then
            ' A Nothing result gives -1, the same "not set" value that SetDefault uses for
            ' IDBancoBilancia.
            Return CInt(tmpObj)
        End If

        Return -1
    End Function

    ''' <summary>
    ''' gets REPARTI CASSA data 
    ''' </summary>
    Public Function GetItem(IDRepartoCassa As Integer) As RepartoCassa
        Dim SQL As String
        Dim rec As SqlClient.SqlDataReader
        Dim Item As New RepartoCassa

        SQL = String.Format("Select * FROM {0} WHERE {1} = {2}", "RepartiCassa", "IDRepartoCassa", IDRepartoCassa)
        ' Only the first row is copied into Item, and the reader is closed after it whether or not
        ' a row was found.
        rec = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult, 360)
        ' SetDefault runs before Read, so an ID with no row yields an item whose ID is -1.
        Item.SetDefault()
        If rec.Read Then
            Item.ID = CInt(rec.Item("IDRepartoCassa"))
            Item.Codice = CInt(rec.Item("Codice"))
            Item.Descrizione = rec.Item("Descrizione").ToString
            Item.AliquotaIVA = CDec(rec.Item("AliquotaIVA"))
            Item.PercMargine = CDec(rec.Item("PercMargine"))
            Item.IsTabacchi = CBool(rec.Item("FLTabacchi"))
            Item.IDBancoBilancia = CInt(rec.Item("IDBancoBilancia"))
            Item.TimeStamp = rec.Item("TimeStampCol")
        End If
        rec.Close()

        Return Item
    End Function

    ''' <summary>
    ''' rapresenta il tabellato REPARTI CASSA 
    ''' </summary>
    Public Structure RepartoCassa
        Dim ID As Integer
        Dim Codice As Integer
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim PercMargine As Decimal
        Dim IsTabacchi As Boolean
        Dim IDBancoBilancia As Integer
        Dim TimeStamp As Object

        ''' <summary>
        ''' Call this on a fresh variable, because a Structure's own default leaves ID and Codice at
        ''' 0 while CheckItem and callers test for -1. Assigning Nothing to a Decimal gives 0, so
        ''' the rate and margin start at 0.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            Codice = -1
            Descrizione = [String].Empty
            AliquotaIVA = Nothing
            PercMargine = Nothing
            IsTabacchi = False
            IDBancoBilancia = -1
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Sub AddItem(ByRef Item As RepartoCassa)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspInsRepartoCassa", "@TimeStampCol", "@IDRepartoCassa")
        With SP
            .ParamNames = {"@Codice", "@Descrizione", "@AliquotaIVA", "@PercMargine", "@FLTabacchi", "@IDBancoBilancia", "@TimeStampCol", "@IDRepartoCassa"}
            ' ParamValues match ParamNames by position. @TimeStampCol goes in as Nothing, and the
            ' constructor names it, together with @IDRepartoCassa, as a value read back through
            ' TimeStampFieldValue and IDFieldValue.
            .ParamValues = {Item.Codice, Item.Descrizione, Item.AliquotaIVA, Item.PercMargine, Item.IsTabacchi, Item.IDBancoBilancia, Nothing, Item.ID}
        End With

        ' execute stored procedure
        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        ' The entry is logged only after ExecStoredProcedure returns, so a call that throws leaves
        ' no entry here.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RepartiCassa AddItem", SP.ParamNames, SP.ParamValues, Nothing)

        ' GetItemID and GetItemID_Tabacchi read newItem.ID right after AddItem, so this write-back
        ' is what gives them the new row's ID.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As RepartoCassa)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspUpdRepartoCassa", "@TimeStampCol", Nothing)
        With SP
            .ParamNames = {"@IDRepartoCassa", "@Codice", "@Descrizione", "@AliquotaIVA", "@PercMargine", "@FLTabacchi",
                           "@IDBancoBilancia", "@OriginalTimeStampCol", "@TimeStampCol"}
            ' Item.TimeStamp, taken from GetItem or the last AddItem or UpdItem, is sent as
            ' @OriginalTimeStampCol. @TimeStampCol starts as Nothing and brings the new version
            ' back, which then replaces Item.TimeStamp for the next UpdItem or DelItem.
            .ParamValues = {Item.ID, Item.Codice, Item.Descrizione, Item.AliquotaIVA, Item.PercMargine, Item.IsTabacchi,
                            Item.IDBancoBilancia, Item.TimeStamp, Nothing}
        End With

        ' execute stored procedure
        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RepartiCassa UpdItem", SP.ParamNames, SP.ParamValues, Nothing)

        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub DelItem(ByRef Item As RepartoCassa)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspDelRepartoCassa", Nothing, Nothing)
        With SP
            .ParamNames = {"@IDRepartoCassa", "@TimeStampCol"}
            .ParamValues = {Item.ID, Item.TimeStamp}
        End With

        ' execute stored procedure
        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.ExecResult, 360)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "RepartiCassa DelItem", SP.ParamNames, SP.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' For example, Codice 12 with no row and MakeItem True inserts "Reparto 12" and returns its
    ''' new ID; with MakeItem False the result stays -1.
    ''' </summary>
    Public Function GetItemID(Codice As Integer, MakeItem As Boolean) As Integer
        Dim SQL As String
        Dim tmpObj As Object
        Dim res As Integer = -1 ' errore

        ' cerca in tabellato
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", "IDRepartoCassa", "RepartiCassa", "Codice", Codice)
        tmpObj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        res = If(tmpObj Is Nothing, -1, CInt(tmpObj))

        If res = -1 Then
            If MakeItem Then
                Dim newItem As RepartoCassa

                ' Only Codice and Descrizione are set, so every other field goes into the insert
                ' with its SetDefault value.
                newItem.SetDefault()
                newItem.Codice = Codice
                newItem.Descrizione = String.Format("Reparto {0}", Codice)
                AddItem(newItem)
                res = newItem.ID
            End If
        End If

        Return res
    End Function

    ''' <summary>
    ''' Get Default Item
    ''' </summary>
    Public Function GetDefaultItemID() As Integer
        Dim SQL As String
        Dim tmpObj As Object

        ' cerca in tabellato
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "IDRepartoCassa", "RepartiCassa", "FLDefault")
        tmpObj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        ' Both Nothing and DBNull results fall through to -1.
        If Not tmpObj Is Nothing AndAlso Not IsDBNull(tmpObj) Then Return CInt(tmpObj)

        Return -1 ' errore
    End Function

    ''' <summary>
    ''' Get Default "Tabacchi" Value
    ''' </summary>
    Public Function GetItemID_Tabacchi() As Integer
        Dim SQL As String
        Dim tmpObj As Object
        Dim res As Integer = -1 ' errore

        ' cerca in tabellato
        SQL = String.Format("SELECT {0} FROM {1} WHERE {2} = 1", "IDRepartoCassa", "RepartiCassa", "FLTabacchi")
        tmpObj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        res = If(tmpObj Is Nothing, -1, CInt(tmpObj))

        ' There is no MakeItem switch here: when no row has FLTabacchi = 1, a "Tabacchi" item is
        ' always inserted and its new ID returned, with its Codice left at -1 from SetDefault.
        If res = -1 Then
            Dim newItem As RepartoCassa

            newItem.SetDefault()
            newItem.Descrizione = "Tabacchi"
            newItem.IsTabacchi = True
            AddItem(newItem)
            res = newItem.ID
        End If

        Return res
    End Function

    Public Enum CheckItemResult
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum

    ''' <summary>
    ''' The rules are tried in order and the first failure wins. So a duplicate code with an empty
    ''' description reports CodiceNonUnivoco, and the uniqueness query runs only once Codice is not
    ''' -1.
    ''' </summary>
    Public Function CheckItem(ByRef Item As RepartoCassa) As CheckItemResult

        If Item.Codice = -1 Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        Else
            Return CheckItemResult.OK
        End If

    End Function


    Sub New(DBParams As MSSqlServer.DBParams)
        ' Hands the base class the table, view, ID-column and code-column names.
        MyBase.New(DBParams, "RepartiCassa", "viewRepartiCassa", "IDRepartoCassa", "Codice", {"IDRepartoCassa"})
    End Sub

End Class
