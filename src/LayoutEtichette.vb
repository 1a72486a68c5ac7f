' Reads and maintains label layout records in the Etichetta_Layout table over one SQL Server
' connection that the constructor opens and Dispose closes. Lookups and lists build SQL text and
' run it through the MSSqlServer helper. Inserts, updates and deletes call stored procedures and
' copy the generated ID and row timestamp back into the caller's LayoutEtichetta. GetItem fills
' that structure, and the timestamp it carries is handed back on update and delete. CheckItem
' reports the first validation rule a structure breaks, including a database check that Codice is
' unique.
Imports Sydadex.DB.SqlServer

Public Class LayoutEtichette
    Implements IDisposable

    ''' <summary>
    ''' Values are stored in CodTipo as their decimal number through ToString("D"), e.g. Offerta
    ''' becomes 2; CheckItem requires FileLayout only for 1 to 4, not for 11 to 15.
    ''' </summary>
    Public Enum TipoLayout
        Standard = 1
        Offerta = 2
        Prodotto = 3
        Lotto = 4

        ElettronicaSmall = 11
        ElettronicaNormale = 12
        ElettronicaMacelleria = 13
        ElettronicaOrtofrutta = 14
        ElettronicaPescheria = 15
    End Enum

    ''' <summary>
    ''' In-memory copy of one Etichetta_Layout row; ID -1 marks a record not yet in the database,
    ''' and TimeStamp holds the TimeStampCol value that UpdItem and DelItem send back.
    ''' </summary>
    Public Structure LayoutEtichetta

        Dim ID As Int32
        Dim Tipo As TipoLayout
        Dim Codice As String
        Dim Descrizione As String
        Dim FileLayout As String
        Dim [Default] As Boolean
        ''' <summary>
        ''' Kept as Object because it is taken straight from the reader's TimeStampCol and passed
        ''' back unchanged to the stored procedures; it is Nothing until the row is read or
        ''' inserted.
        ''' </summary>
        Dim TimeStamp As Object

        ''' <summary>
        ''' Resets every field to the new-record state; GetItem calls it first so an unknown ID
        ''' returns ID -1 with empty strings instead of leftover values.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.Tipo = TipoLayout.Standard
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.FileLayout = String.Empty
            Me.Default = False
            Me.TimeStamp = Nothing
        End Sub

    End Structure

    ''' <summary>
    ''' Opened in the constructor and shared by every query and stored procedure call of the
    ''' instance until Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

#Region " Private "

    ''' <summary>
    ''' True when no other row uses Codice; ItemID -1 counts all rows, any other ItemID excludes
    ''' that row so a record being edited does not clash with itself. Example: ItemID 5 and Codice A
    ''' count rows with Codice A and an ID other than 5, and only a count of 0 returns True.
    ''' </summary>
    Private Function CheckUniqueItemCod(ByVal Codice As String, ByVal ItemID As Int32) As Boolean
        Dim SqlCmd As String

        If ItemID = -1 Then
            ' Codice is trimmed and its apostrophes doubled so it stays inside the quoted literal,
            ' e.g. L'X becomes 'L''X'.
            SqlCmd = String.Format("SELECT COUNT(*) FROM {0} WHERE Codice = '{1}'", _
                                  "Etichetta_Layout", _
                                  Codice.Trim.Replace("'", "''"))
        Else
            SqlCmd = String.Format("SELECT COUNT(*) FROM {0} WHERE IDLayoutEtichetta <> {1} AND Codice = '{2}'", _
                                   "Etichetta_Layout", _
                                   ItemID, _
                                   Codice.Trim.Replace("'", "''"))
        End If

        Return CInt(New MSSqlServer().ExecuteScalar(SqlCmd, _DBConn)) = 0
    End Function

#End Region

    ''' <summary>
    ''' Filter and Sort are appended verbatim after WHERE and ORDER BY, so they must be valid SQL
    ''' over Etichetta_Layout columns; an empty array comes back when no row matches.
    ''' </summary>
    Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Int32()
        Dim SqlCmd As String

        SqlCmd = String.Format("SELECT {0} FROM {1}", _
                               "IDLayoutEtichetta", _
                               "Etichetta_Layout")
        If Not String.IsNullOrEmpty(Filter) Then
            SqlCmd &= " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            SqlCmd &= " ORDER BY " & Sort
        End If

        ' Items(-1) declares an empty array; each row grows it by one with ReDim Preserve, which
        ' copies the array every time.
        Dim Items(-1) As Int32

        Dim Tmp As SqlClient.SqlDataReader = _
            New MSSqlServer().ExecuteReader(SqlCmd, _DBConn, CommandBehavior.SingleResult, 360)
        Do While Tmp.Read
            ReDim Preserve Items(Items.GetUpperBound(0) + 1)
            Items(Items.GetUpperBound(0)) = Tmp("IDLayoutEtichetta")
        Loop
        ' Closing the reader releases the shared connection for the next command.
        Tmp.Close()

        Return Items
    End Function

    ''' <summary>
    ''' Looks up the ID by exact, trimmed Codice; -1 means the argument was null or empty or no row
    ''' matched.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String) As Int32
        Dim ItemID As Int32 = -1

        If String.IsNullOrEmpty(Codice) Then
            Return ItemID
        End If

        Dim SqlCmd As String = String.Format("SELECT IDLayoutEtichetta FROM {0} WHERE Codice = '{1}'", _
                                             "Etichetta_Layout", _
                                             Codice.Trim.Replace("'", "''"))
        Dim Tmp As Object = New MSSqlServer().ExecuteScalar(SqlCmd, _DBConn)
        ' A non-null scalar is converted implicitly to Int32; when the scalar comes back as
        ' Nothing, -1 is kept.
        If Tmp IsNot Nothing Then ItemID = Tmp

        Return ItemID
    End Function

    ''' <summary>
    ''' Returns the ID of a row of the given type flagged FLDefault = 1, or -1 when that type has
    ''' none; with several flagged rows, TOP 1 takes whichever the server returns first.
    ''' </summary>
    Public Function GetDefaultItemID(ByVal Tipo As TipoLayout) As Int32
        Dim ItemID As Int32 = -1

        Dim SqlCmd As String = String.Format("SELECT TOP 1 IDLayoutEtichetta FROM {0} WHERE CodTipo = {1} AND FLDefault = 1", _
                                             "Etichetta_Layout", _
                                             Tipo.ToString("D"))
        Dim Tmp As Object = New MSSqlServer().ExecuteScalar(SqlCmd, _DBConn)
        If Tmp IsNot Nothing Then ItemID = Tmp

        Return ItemID
    End Function

    ''' <summary>
    ''' Same lookup across several types: the strings are joined into an IN list, so each must be a
    ''' numeric type code, e.g. {"11","12"} gives CodTipo IN (11,12).
    ''' </summary>
    Public Function GetDefaultItemID(ByVal Tipo() As String) As Int32
        Dim ItemID As Int32 = -1

        Dim SqlCmd As String = String.Format("SELECT TOP 1 IDLayoutEtichetta FROM {0} WHERE CodTipo IN ({1}) AND FLDefault = 1", _
                                             "Etichetta_Layout", _
                                             String.Join(",", Tipo))
        Dim Tmp As Object = New MSSqlServer().ExecuteScalar(SqlCmd, _DBConn)
        If Tmp IsNot Nothing Then ItemID = Tmp

        Return ItemID
    End Function

    ''' <summary>
    ''' Returns the row as a LayoutEtichetta, or the SetDefault values with ID -1 when the ID does
    ''' not exist.
    ''' </summary>
    Public Function GetItem(ByVal IDLayoutEtichetta As Int32) As LayoutEtichetta
        Dim SqlCmd As String = String.Format("SELECT * FROM {0} WHERE IDLayoutEtichetta = {1}", _
                                             "Etichetta_Layout", _
                                             IDLayoutEtichetta)

        Dim Tmp As SqlClient.SqlDataReader = _
            New MSSqlServer().ExecuteReader(SqlCmd, _DBConn, CommandBehavior.SingleResult, 360)

        Dim Item As New LayoutEtichetta

        Item.SetDefault()

        If Tmp.Read Then
            Item.ID = Tmp("IDLayoutEtichetta")
            ' The number in CodTipo becomes the TipoLayout value directly.
            Item.Tipo = Tmp("CodTipo")
            Item.Codice = Tmp("Codice").ToString
            Item.Descrizione = Tmp("Descrizione").ToString
            Item.FileLayout = Tmp("FileLayout").ToString
            Item.Default = Tmp("FLDefault")
            ' The row timestamp is kept so a later UpdItem or DelItem can pass it back.
            Item.TimeStamp = Tmp("TimeStampCol")
        End If
        Tmp.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Inserts Item through uspInsLayoutEtichetta; because Item is ByRef, the new ID and timestamp
    ''' are written back into the caller's structure. The incoming Item.ID is not sent.
    ''' </summary>
    Public Sub AddItem(ByRef Item As LayoutEtichetta)
        ' The two extra names are the parameters whose values are read back afterwards as
        ' TimeStampFieldValue and IDFieldValue.
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsLayoutEtichetta", "@TimeStampCol", "@IDLayoutEtichetta")
        With SP

            ' Names and values are paired by position, so both arrays must keep the same order;
            ' the last two entries are the ones read back, sent in as Nothing and -1.
            .ParamNames = {"@Codice", _
                           "@CodTipo", _
                           "@Descrizione", _
                           "@FileLayout", _
                           "@FLDefault", _
                           "@TimeStampCol", _
                           "@IDLayoutEtichetta"}
            .ParamValues = {Item.Codice, _
                            Item.Tipo.ToString("D"), _
                            Item.Descrizione, _
                            Item.FileLayout, _
                            Item.Default, _
                            Nothing, _
                            -1}

        End With

        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As LayoutEtichetta)
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspUpdLayoutEtichetta", "@TimeStampCol", Nothing)
        With SP

            .ParamNames = {"@IDLayoutEtichetta", _
                           "@Codice", _
                           "@CodTipo", _
                           "@Descrizione", _
                           "@FileLayout", _
                           "@FLDefault", _
                           "@OriginalTimeStampCol", _
                           "@TimeStampCol"}
            .ParamValues = {Item.ID, _
                            Item.Codice, _
                            Item.Tipo.ToString("D"), _
                            Item.Descrizione, _
                            Item.FileLayout, _
                            Item.Default, _
                            Item.TimeStamp, _
                            Nothing}

        End With

        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends the ID and the last known timestamp; Item is left unchanged, so it still holds the
    ''' deleted row's ID and TimeStamp afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As LayoutEtichetta)
        Dim SP As New MSSqlServer.SqlDBStoredProc("uspDelLayoutEtichetta", Nothing, Nothing)
        With SP

            .ParamNames = {"@IDLayoutEtichetta", _
                           "@TimeStampCol"}
            .ParamValues = {Item.ID, _
                            Item.TimeStamp}

        End With

        Call New MSSqlServer().ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Reads from viewEtichetta_Layout rather than the table. Null or empty Fields select all
    ''' columns, and Filter and Sort are appended verbatim as in GetItemIDs.
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, _
                              Optional ByVal Filter As String = Nothing, _
                              Optional ByVal Sort As String = Nothing) As DataTable
        Dim SqlCmd As String = "SELECT {0} FROM {1}"
        If Fields Is Nothing OrElse Fields.Length = 0 Then
            SqlCmd = String.Format(SqlCmd, "*", "viewEtichetta_Layout")
        Else
            SqlCmd = String.Format(SqlCmd, String.Join(",", Fields), "viewEtichetta_Layout")
        End If
        If Not String.IsNullOrEmpty(Filter) Then
            SqlCmd &= " WHERE " & Filter
        End If
        If Not String.IsNullOrEmpty(Sort) Then
            SqlCmd &= " ORDER BY " & Sort
        End If

        Return New MSSqlServer().GetDataTable(SqlCmd, _DBConn, "IDLayoutEtichetta", 360, Nothing)
    End Function

    ''' <summary>
    ''' Checks run in order and the first failure is returned: Codice present, Codice unique,
    ''' Descrizione present, then FileLayout present for types 1 to 4 only. A Codice made only of
    ''' spaces passes the first check, because it is trimmed only inside the uniqueness query.
    ''' </summary>
    Public Function CheckItem(ByRef Item As LayoutEtichetta) As CheckItemResult
        If String.IsNullOrEmpty(Item.Codice) Then
            Return CheckItemResult.CodiceObbligatorio
        ElseIf Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        ElseIf (Item.Tipo = TipoLayout.Standard OrElse _
                Item.Tipo = TipoLayout.Offerta OrElse _
                Item.Tipo = TipoLayout.Prodotto OrElse _
                Item.Tipo = TipoLayout.Lotto) AndAlso _
                String.IsNullOrEmpty(Item.FileLayout) Then
            Return CheckItemResult.FileLayoutObbligatorio
        Else
            Return CheckItemResult.OK
        End If
    End Function

    Public Enum CheckItemResult
        OK

        CodiceObbligatorio
        CodiceNonUnivoco
        DescrizioneObbligatoria
        FileLayoutObbligatorio
    End Enum

#Region " IDisposable Support "

    ''' <summary>
    ''' Opens the connection used for the whole life of the instance; every other method depends on
    ''' it, so none may run after Dispose.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, _DefCommandTimeout, 120)
    End Sub

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' disposedValue makes repeated calls do nothing; the connection is closed if still open,
        ' disposed and cleared only on the Dispose() path.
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
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
