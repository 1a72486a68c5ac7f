Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

''' <summary>
''' Maps Fornitore_PuntoVendita rows, keyed by IDPVForn, to the FornPuntoVendita structure and back,
''' in both database and DataRow form; GruppiArticoli below does the same for GruppoArticoli rows.
''' Reads build plain SQL text. GetItem by supplier and store first resolves the key with GetItemID,
''' then loads the full row by that key. Writes go through stored procedures, and AddItem and
''' UpdItem take the structure ByRef so the key and timestamp returned by the procedure land in the
''' caller's copy, which a later UpdItem or DelItem sends back. The FTP password is decoded with
''' Stringhe.Decode on read and encoded with Stringhe.Encode on write, using the same key, while the
''' DataRow converters copy it unchanged.
''' </summary>
Public Class FornPuntiVendita
    Inherits AnagBaseItemWithInt64ID

#Region "Enumerati"

    ''' <summary>
    ''' Flag values are powers of two so that days combine with Or: Monday and Friday give &amp;H1
    ''' Or &amp;H10 = &amp;H11, which is 17, and Nessuno (0) means no day. GetItem and DataRow2Item
    ''' cast the stored integer straight back to this type.
    ''' </summary>
    <Flags> _
    Public Enum GiorniConsegna As Int32
        Nessuno = &H0
        Lunedi = &H1
        Martedi = &H2
        Mercoledi = &H4
        Giovedi = &H8
        Venerdi = &H10
        Sabato = &H20
        Domenica = &H40
    End Enum

    ''' <summary>
    ''' Codes are written to the procedures and to DataRows as decimal text via ToString("D"), so
    ''' FTP goes out as "2", and Item2DataRow looks up the description by that number.
    ''' </summary>
    Public Enum TipoTrasmOrdine As Int32
        OnlyExport = &H0
        Mail = &H1
        FTP = &H2
    End Enum

#End Region

    Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' Gives the base class the table, the view, the key column IDPVForn and the pair IDPV,
        ' IDFornitore; the queries in this class name the table directly, not the view.
        MyBase.New(DBParams, "Fornitore_PuntoVendita", "viewFornitore_PuntoVendita", "IDPVForn", New String() {"IDPV", "IDFornitore"})
    End Sub

#Region "Strutture"

    ''' <summary>
    ''' A New instance holds zeros and Nothing, so callers run SetDefault first, as GetItem and
    ''' DataRow2Item do, to get -1 keys and the FTP defaults.
    ''' </summary>
    Public Structure FornPuntoVendita
        Public ID As Int64
        Public IDFornitore As Int32
        Public IDPV As Int32
        Public CodIDMercato As String

        Public GiorniConsegna As GiorniConsegna

        Public DocAcqCostoAggPerc As Decimal
        Public DocAcqCostoAggVal As Decimal
        Public DocAcqScontoPerc As Decimal
        Public DocAcqScontoVal As Decimal
        Public DocAcqSpeseTrasportoPerc As Decimal
        Public DocAcqSpeseTrasportoVal As Decimal

        Public FLOrdinePezzi As Boolean

        'Campi per trasmissione ordine
        Public CodTipoTrasmOrdine As TipoTrasmOrdine
        '  Indirizzo mail
        Public Ordini_IndirizzoMail As String
        '  FTP
        Public Ordini_FTPCheckUploadSize As Boolean
        Public Ordini_FTPNumRetry As Byte
        Public Ordini_FTPOverwrite As Boolean
        Public Ordini_FTPPassive As Boolean
        Public Ordini_FTPServerAddress As String
        Public Ordini_FTPServerRoot As String
        Public Ordini_FTPUserName As String
        Public Ordini_FTPUserPwd As String
        Public Ordini_FTPTimeOut As Short

        ''' <summary>
        ''' Row timestamp read from TimeStampCol; AddItem and UpdItem refresh it and UpdItem and
        ''' DelItem send it back, so it should come from the latest read or write of the same row.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' -1 in ID, IDFornitore and IDPV marks a record not yet stored; TimeStamp is left
        ''' untouched, so it is Nothing only on a fresh instance.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            IDFornitore = -1
            IDPV = -1
            CodIDMercato = String.Empty

            GiorniConsegna = GiorniConsegna.Nessuno

            DocAcqCostoAggPerc = 0
            DocAcqCostoAggVal = 0
            DocAcqScontoPerc = 0
            DocAcqScontoVal = 0
            DocAcqSpeseTrasportoPerc = 0
            DocAcqSpeseTrasportoVal = 0

            FLOrdinePezzi = False

            'Campi per trasmissione ordine
            CodTipoTrasmOrdine = TipoTrasmOrdine.OnlyExport

            '  Indirizzo mail
            Ordini_IndirizzoMail = String.Empty

            '  FTP
            Ordini_FTPCheckUploadSize = True
            ' FTP defaults: upload size check, overwrite and passive mode on, 3 retries and a
            ' timeout of 60.
            Ordini_FTPNumRetry = 3
            Ordini_FTPOverwrite = True
            Ordini_FTPPassive = True
            Ordini_FTPServerAddress = String.Empty
            Ordini_FTPServerRoot = String.Empty
            Ordini_FTPUserName = String.Empty
            Ordini_FTPUserPwd = String.Empty
            Ordini_FTPTimeOut = 60
        End Sub

    End Structure

#End Region

#Region "Read"

    ''' <summary>
    ''' The two integers are formatted into the query text and the single IDPVForn value is
    ''' returned; when the lookup gives Nothing the result is -1, the same value SetDefault uses for
    ''' an unsaved record.
    ''' </summary>
    Public Function GetItemID(ByVal IDFornitore As Int32, ByVal IDPV As Int32) As Int64
        Dim StrSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", "IDPVForn", "Fornitore_PuntoVendita", "IDFornitore", IDFornitore, "IDPV", IDPV)
        Dim CurrVal As Object

        CurrVal = _MSSqlServer.ExecuteScalar(StrSQL, _DBConn)
        If Not CurrVal Is Nothing Then
            Return CLng(CurrVal)
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Same lookup as GetItemID but for CodIDMercato, trimmed; no match gives String.Empty, and a
    ''' NULL column also becomes empty because DBNull converts to an empty string.
    ''' </summary>
    Public Function GetItemCodIDMercato(ByVal IDFornitore As Int32, ByVal IDPV As Int32) As String
        Dim StrSQL As String = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = {5}", "CodIDMercato", "Fornitore_PuntoVendita", "IDFornitore", IDFornitore, "IDPV", IDPV)
        Dim CurrVal As Object

        CurrVal = _MSSqlServer.ExecuteScalar(StrSQL, _DBConn)
        If Not CurrVal Is Nothing Then
            Return CurrVal.ToString().Trim()
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Runs two queries: the key is resolved first, and when no pairing exists the key-based
    ''' GetItem runs with -1 and, finding no row for it, returns the SetDefault values.
    ''' </summary>
    Public Function GetItem(ByVal IDFornitore As Int32, ByVal IDPV As Int32) As FornPuntoVendita
        Return GetItem(GetItemID(IDFornitore, IDPV))
    End Function

    Public Function GetItem(ByVal IDPVForn As Int64) As FornPuntoVendita
        Dim StrSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "Fornitore_PuntoVendita", "IDPVForn", IDPVForn)
        Dim Reader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(StrSQL, _DBConn, CommandBehavior.SingleResult, 360)
        Dim RetItem As New FornPuntoVendita

        Try
            With RetItem
                ' Defaults are set before the read so that an empty result still returns a
                ' complete item with ID -1.
                .SetDefault()

                ' Only the first row is read; each CType below throws on a NULL column, and the
                ' Finally block still closes the reader.
                If Reader.Read() Then
                    .ID = CType(Reader("IDPVForn"), Int64)
                    .IDFornitore = CType(Reader("IDFornitore"), Int32)
                    .IDPV = CType(Reader("IDPV"), Int32)
                    .CodIDMercato = Reader("CodIDMercato").ToString()

                    .GiorniConsegna = CType(Reader("GiorniConsegna"), GiorniConsegna)

                    .DocAcqCostoAggPerc = CType(Reader("DocAcqCostoAggPerc"), Decimal)
                    .DocAcqCostoAggVal = CType(Reader("DocAcqCostoAggVal"), Decimal)
                    .DocAcqScontoPerc = CType(Reader("DocAcqScontoPerc"), Decimal)
                    .DocAcqScontoVal = CType(Reader("DocAcqScontoVal"), Decimal)
                    .DocAcqSpeseTrasportoPerc = CType(Reader("DocAcqSpeseTrasportoPerc"), Decimal)
                    .DocAcqSpeseTrasportoVal = CType(Reader("DocAcqSpeseTrasportoVal"), Decimal)
                    .FLOrdinePezzi = CType(Reader("FLOrdinePezzi"), Boolean)

                    .CodTipoTrasmOrdine = CType(Reader("CodTipoTrasmOrdine"), TipoTrasmOrdine)
                    .Ordini_IndirizzoMail = Reader("Ordini_IndirizzoMail").ToString()
                    .Ordini_FTPCheckUploadSize = CType(Reader("Ordini_FTPCheckUploadSize"), Boolean)
                    .Ordini_FTPNumRetry = CType(Reader("Ordini_FTPNumRetry"), Byte)
                    .Ordini_FTPOverwrite = CType(Reader("Ordini_FTPOverwrite"), Boolean)
                    .Ordini_FTPPassive = CType(Reader("Ordini_FTPPassive"), Boolean)
                    .Ordini_FTPServerAddress = Reader("Ordini_FTPServerAddress").ToString()
                    .Ordini_FTPServerRoot = Reader("Ordini_FTPServerRoot").ToString()
                    .Ordini_FTPUserName = Reader("Ordini_FTPUserName").ToString
                    ' The stored password passes through Stringhe.Decode with the same key that
                    ' AddItem and UpdItem give Stringhe.Encode, so the structure holds the decoded
                    ' form.
                    .Ordini_FTPUserPwd = Stringhe.Decode(Reader("Ordini_FTPUserPwd").ToString(), "CRYPT_KEY_PLACEHOLDER")
                    .Ordini_FTPTimeOut = CType(Reader("Ordini_FTPTimeOut"), Int16)

                    .TimeStamp = Reader("TimeStampCol")

                End If
            End With
        Finally
            Reader.Close()
        End Try

        Return RetItem
    End Function

#End Region

#Region "Write"

    Public Sub AddItem(ByRef Item As FornPuntoVendita)
        ' The two names given to the constructor match the last two entries of ParamNames; their
        ' values Nothing and -1 only fill the slots, and after the call the new key and timestamp
        ' are read from IDFieldValue and TimeStampFieldValue.
        Dim ItemSP As New MSSqlServer.SqlDBStoredProc("uspInsFornPV", "@TimeStampCol", "@IDPVForn")

        With ItemSP
            ' ParamNames and ParamValues pair by position, 24 entries each here, so adding a
            ' column means inserting into both arrays at the same index.
            .ParamNames = New String() {"@IDFornitore", "@IDPV", "@CodIDMercato", "@GiorniConsegna", "@DocAcqCostoAggPerc", "@DocAcqCostoAggVal", "@DocAcqScontoPerc", "@DocAcqScontoVal", _
                                        "@DocAcqSpeseTrasportoPerc", "@DocAcqSpeseTrasportoVal", "@FLOrdinePezzi", "@CodTipoTrasmOrdine", "@Ordini_IndirizzoMail", "@Ordini_FTPCheckUploadSize", "@Ordini_FTPNumRetry", _
                                        "@Ordini_FTPOverwrite", "@Ordini_FTPPassive", "@Ordini_FTPServerAddress", "@Ordini_FTPServerRoot", "@Ordini_FTPUserName", "@Ordini_FTPUserPwd", "@Ordini_FTPTimeOut", _
                                        "@TimeStampCol", "@IDPVForn"}
            ' CodTipoTrasmOrdine goes as its decimal digits and the password as returned by
            ' Stringhe.Encode, mirroring the Decode in GetItem.
            .ParamValues = New Object() {Item.IDFornitore, Item.IDPV, Item.CodIDMercato, Item.GiorniConsegna, Item.DocAcqCostoAggPerc, Item.DocAcqCostoAggVal, Item.DocAcqScontoPerc, Item.DocAcqScontoVal, _
                                        Item.DocAcqSpeseTrasportoPerc, Item.DocAcqSpeseTrasportoVal, Item.FLOrdinePezzi, Item.CodTipoTrasmOrdine.ToString("D"), Item.Ordini_IndirizzoMail, Item.Ordini_FTPCheckUploadSize, Item.Ordini_FTPNumRetry, _
                                        Item.Ordini_FTPOverwrite, Item.Ordini_FTPPassive, Item.Ordini_FTPServerAddress, Item.Ordini_FTPServerRoot, Item.Ordini_FTPUserName, Stringhe.Encode(Item.Ordini_FTPUserPwd, "CRYPT_KEY_PLACEHOLDER"), Item.Ordini_FTPTimeOut, _
                                        Nothing, -1}
        End With

        _MSSqlServer.ExecStoredProcedure(ItemSP, _DBConn, , 360)
        ' Item is ByRef because FornPuntoVendita is a structure; passed ByVal, the new ID and
        ' timestamp would be set on a copy and lost to the caller.
        Item.ID = CType(ItemSP.IDFieldValue, Int64)
        Item.TimeStamp = ItemSP.TimeStampFieldValue
        ' The log entry is written only after the procedure call returns, so a call that throws
        ' leaves no entry here.
        Sydadex.Shared.Log.WriteSPLog(Sydadex.Shared.Log.LevelType.Debug, , "FornPuntiVendita AddItem", ItemSP.ParamNames, ItemSP.ParamValues)
    End Sub

    Public Sub UpdItem(ByRef Item As FornPuntoVendita)
        ' Only @TimeStampCol is named as the returned field; the current Item.TimeStamp goes in as
        ' @OriginalTimeStampCol and the value read back afterwards replaces it.
        Dim ItemSP As New MSSqlServer.SqlDBStoredProc("uspUpdFornPV", "@TimeStampCol")

        With ItemSP
            .ParamNames = New String() {"@IDPVForn", "@IDFornitore", "@IDPV", "@CodIDMercato", "@GiorniConsegna", "@DocAcqCostoAggPerc", "@DocAcqCostoAggVal", "@DocAcqScontoPerc", "@DocAcqScontoVal", _
                                        "@DocAcqSpeseTrasportoPerc", "@DocAcqSpeseTrasportoVal", "@FLOrdinePezzi", "@CodTipoTrasmOrdine", "@Ordini_IndirizzoMail", "@Ordini_FTPCheckUploadSize", "@Ordini_FTPNumRetry", _
                                        "@Ordini_FTPOverwrite", "@Ordini_FTPPassive", "@Ordini_FTPServerAddress", "@Ordini_FTPServerRoot", "@Ordini_FTPUserName", "@Ordini_FTPUserPwd", "@Ordini_FTPTimeOut", _
                                        "@OriginalTimeStampCol", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.IDFornitore, Item.IDPV, Item.CodIDMercato, Item.GiorniConsegna, Item.DocAcqCostoAggPerc, Item.DocAcqCostoAggVal, Item.DocAcqScontoPerc, Item.DocAcqScontoVal, _
                                        Item.DocAcqSpeseTrasportoPerc, Item.DocAcqSpeseTrasportoVal, Item.FLOrdinePezzi, Item.CodTipoTrasmOrdine.ToString("D"), Item.Ordini_IndirizzoMail, Item.Ordini_FTPCheckUploadSize, Item.Ordini_FTPNumRetry, _
                                        Item.Ordini_FTPOverwrite, Item.Ordini_FTPPassive, Item.Ordini_FTPServerAddress, Item.Ordini_FTPServerRoot, Item.Ordini_FTPUserName, Stringhe.Encode(Item.Ordini_FTPUserPwd, "CRYPT_KEY_PLACEHOLDER"), Item.Ordini_FTPTimeOut, _
                                        Item.TimeStamp, Nothing}
        End With

        _MSSqlServer.ExecStoredProcedure(ItemSP, _DBConn, , 360)
        ' Refreshing the timestamp in the caller's copy lets a second UpdItem or a DelItem on the
        ' same item send the current value.
        Item.TimeStamp = ItemSP.TimeStampFieldValue
        Sydadex.Shared.Log.WriteSPLog(Sydadex.Shared.Log.LevelType.Debug, , "FornPuntiVendita UpdItem", ItemSP.ParamNames, ItemSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Sends only the key and the timestamp held by Item; the structure itself is not changed, so
    ''' its ID still holds the deleted key afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As FornPuntoVendita)
        Dim ItemSP As New MSSqlServer.SqlDBStoredProc("uspDelFornPV")

        With ItemSP
            .ParamNames = New String() {"@IDPVForn", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With

        _MSSqlServer.ExecStoredProcedure(ItemSP, _DBConn, , 360)
        Sydadex.Shared.Log.WriteSPLog(Sydadex.Shared.Log.LevelType.Debug, , "FornPuntiVendita DelItem", ItemSP.ParamNames, ItemSP.ParamValues)
    End Sub

#End Region

#Region "Check Item Validation"

    Public Enum CheckItemResult As Int32
        OK = 0
    End Enum

    Public Function CheckItem(ByRef Item As FornPuntoVendita) As CheckItemResult
        Return CheckItemResult.OK
    End Function

#End Region

#Region "Metodi statici - conversione da e verso DataRow"

    ''' <summary>
    ''' Fills an existing row column by column; TimeStamp is not written. TipiTrasmOrdine must hold
    ''' a row whose Codice equals the numeric transmission code, because Select(...)(0) throws when
    ''' nothing matches.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As FornPuntoVendita, ByRef ItemRow As DataRow, ByRef TipiTrasmOrdine As DataTable)

        ItemRow("IDPVForn") = Item.ID
        ItemRow("IDFornitore") = Item.IDFornitore
        ItemRow("IDPV") = Item.IDPV
        ItemRow("CodIDMercato") = Item.CodIDMercato

        ItemRow("GiorniConsegna") = Item.GiorniConsegna

        ItemRow("DocAcqCostoAggPerc") = Item.DocAcqCostoAggPerc
        ItemRow("DocAcqCostoAggVal") = Item.DocAcqCostoAggVal
        ItemRow("DocAcqScontoPerc") = Item.DocAcqScontoPerc
        ItemRow("DocAcqScontoVal") = Item.DocAcqScontoVal
        ItemRow("DocAcqSpeseTrasportoPerc") = Item.DocAcqSpeseTrasportoPerc
        ItemRow("DocAcqSpeseTrasportoVal") = Item.DocAcqSpeseTrasportoVal
        ItemRow("FLOrdinePezzi") = Item.FLOrdinePezzi

        ItemRow("CodTipoTrasmOrdine") = Item.CodTipoTrasmOrdine.ToString("D")
        ' For TipoTrasmOrdine.Mail the filter reads "Codice = 1", as the {1:D} format writes the
        ' enum as its number rather than its name.
        Dim StrFilter As String = String.Format("{0} = {1:D}", "Codice", Item.CodTipoTrasmOrdine)
        ItemRow("DescrTipoTrasmOrdine") = TipiTrasmOrdine.Select(StrFilter)(0)("Descrizione").ToString()
        ItemRow("Ordini_IndirizzoMail") = Item.Ordini_IndirizzoMail
        ItemRow("Ordini_FTPCheckUploadSize") = Item.Ordini_FTPCheckUploadSize
        ItemRow("Ordini_FTPNumRetry") = Item.Ordini_FTPNumRetry
        ItemRow("Ordini_FTPOverwrite") = Item.Ordini_FTPOverwrite
        ItemRow("Ordini_FTPPassive") = Item.Ordini_FTPPassive
        ItemRow("Ordini_FTPServerAddress") = Item.Ordini_FTPServerAddress
        ItemRow("Ordini_FTPServerRoot") = Item.Ordini_FTPServerRoot
        ItemRow("Ordini_FTPUserName") = Item.Ordini_FTPUserName
        ' The password is copied in the decoded form held in memory, without Stringhe.Encode,
        ' unlike AddItem and UpdItem.
        ItemRow("Ordini_FTPUserPwd") = Item.Ordini_FTPUserPwd
        ItemRow("Ordini_FTPTimeOut") = Item.Ordini_FTPTimeOut

    End Sub

    ''' <summary>
    ''' Reverse of Item2DataRow. TimeStamp is not read, so the returned item carries Nothing there,
    ''' and each CType throws if its column is DBNull. The password is taken as the row holds it,
    ''' with no decoding.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As FornPuntoVendita
        Dim RetItem As New FornPuntoVendita

        With RetItem
            .SetDefault()

            .ID = CType(ItemRow("IDPVForn"), Int64)
            .IDFornitore = CType(ItemRow("IDFornitore"), Int32)
            .IDPV = CType(ItemRow("IDPV"), Int32)
            .CodIDMercato = ItemRow("CodIDMercato").ToString()

            .GiorniConsegna = CType(ItemRow("GiorniConsegna"), GiorniConsegna)

            .DocAcqCostoAggPerc = CType(ItemRow("DocAcqCostoAggPerc"), Decimal)
            .DocAcqCostoAggVal = CType(ItemRow("DocAcqCostoAggVal"), Decimal)
            .DocAcqScontoPerc = CType(ItemRow("DocAcqScontoPerc"), Decimal)
            .DocAcqScontoVal = CType(ItemRow("DocAcqScontoVal"), Decimal)
            .DocAcqSpeseTrasportoPerc = CType(ItemRow("DocAcqSpeseTrasportoPerc"), Decimal)
            .DocAcqSpeseTrasportoVal = CType(ItemRow("DocAcqSpeseTrasportoVal"), Decimal)
            .FLOrdinePezzi = CType(ItemRow("FLOrdinePezzi"), Boolean)

            .CodTipoTrasmOrdine = CType(ItemRow("CodTipoTrasmOrdine"), TipoTrasmOrdine)
            .Ordini_IndirizzoMail = ItemRow("Ordini_IndirizzoMail").ToString()
            .Ordini_FTPCheckUploadSize = CType(ItemRow("Ordini_FTPCheckUploadSize"), Boolean)
            .Ordini_FTPNumRetry = CType(ItemRow("Ordini_FTPNumRetry"), Byte)
            .Ordini_FTPOverwrite = CType(ItemRow("Ordini_FTPOverwrite"), Boolean)
            .Ordini_FTPPassive = CType(ItemRow("Ordini_FTPPassive"), Boolean)
            .Ordini_FTPServerAddress = ItemRow("Ordini_FTPServerAddress").ToString()
            .Ordini_FTPServerRoot = ItemRow("Ordini_FTPServerRoot").ToString()
            .Ordini_FTPUserName = ItemRow("Ordini_FTPUserName").ToString
            .Ordini_FTPUserPwd = ItemRow("Ordini_FTPUserPwd").ToString()
            .Ordini_FTPTimeOut = CType(ItemRow("Ordini_FTPTimeOut"), Int16)

        End With

        Return RetItem
    End Function

#End Region

End Class

''' <summary>
''' Same read, write and check pattern as FornPuntiVendita for GruppoArticoli rows keyed by an Int32
''' IDGruppoArt with a text Codice; GetItemID can also create a missing group on demand.
''' </summary>
Public Class GruppiArticoli
    Inherits Sydadex.Anag.AnagBaseItemWithIntIDAndStrCode

#Region " Read "

    Public Function GetItemID(ByVal Codice As String, ByVal MakeItem As Boolean) As Int32
        Dim StrSQL As String
        Dim CurrID As Object

        ' A Nothing or empty code returns -1 at once, with no query and no new group even when
        ' MakeItem is True.
        If String.IsNullOrEmpty(Codice) Then
            Return -1
        Else
            ' The code is trimmed and each single quote doubled before it is placed between
            ' quotes, so O'K becomes 'O''K' in the statement.
            StrSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", "IDGruppoArt", "GruppoArticoli", "Codice", Codice.Trim().Replace("'", "''"))
            CurrID = _MSSqlServer.ExecuteScalar(StrSQL, _DBConn)
            ' A missing row and a NULL value both map to -1.
            Dim RetValue As Int32 = If(CurrID Is Nothing OrElse IsDBNull(CurrID), -1, CType(CurrID, Int32))

            ' With MakeItem the group is inserted with the trimmed code and a description built
            ' from the untrimmed code, so " A1 " gets Codice "A1" and Descrizione "Gruppo Articoli
            ' A1 "; CheckItem is not run first.
            If RetValue = -1 AndAlso MakeItem Then
                ' Gruppo non presente in tabella, lo aggiungo
                Dim NewItem As New Sydadex.Anag.GruppiArticoli.GruppoArticoli
                NewItem.SetDefault()
                NewItem.Codice = Codice.Trim
                NewItem.Descrizione = String.Format("Gruppo Articoli {0}", Codice)
                Me.AddItem(NewItem)
                ' AddItem takes NewItem ByRef and writes the new key into it, which is why its ID
                ' can be returned here.
                RetValue = NewItem.ID

            End If

            Return RetValue
        End If
    End Function

    ''' <summary>
    ''' As in FornPuntiVendita.GetItem, a key with no row returns the SetDefault values with ID -1,
    ''' and the reader is closed in Finally even if a cast throws.
    ''' </summary>
    Public Function GetItem(ByVal IDGruppoArt As Int32) As GruppoArticoli
        Dim StrSQL As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "GruppoArticoli", "IDGruppoArt", IDGruppoArt)
        Dim Reader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(StrSQL, _DBConn, System.Data.CommandBehavior.SingleResult, 360)
        Dim RetItem As New GruppoArticoli

        Try
            With RetItem
                .SetDefault()

                If Reader.Read() Then
                    .ID = CType(Reader("IDGruppoArt"), Int32)
                    .Codice = Reader("Codice").ToString()
                    .Descrizione = Reader("Descrizione").ToString()

                    .TimeStamp = Reader("TimeStampCol")

                End If
            End With
        Finally
            Reader.Close()
        End Try

        Return RetItem
    End Function

#End Region

#Region " Write "

    Public Sub AddItem(ByRef Item As GruppoArticoli)
        ' The constructor names the timestamp and ID outputs; Nothing and -1 only fill their
        ' slots, and the results come back through TimeStampFieldValue and IDFieldValue into the
        ' ByRef item.
        Dim ItemSP As New MSSqlServer.SqlDBStoredProc("uspInsGruppoArt", "@TimeStampCol", "@IDGruppoArt")

        With ItemSP
            .ParamNames = New String() {"@Codice", "@Descrizione", "@TimeStampCol", "@IDGruppoArt"}
            .ParamValues = New Object() {Item.Codice, Item.Descrizione, Nothing, -1}
        End With

        _MSSqlServer.ExecStoredProcedure(ItemSP, _DBConn, , 360)
        Item.ID = CType(ItemSP.IDFieldValue, Int32)
        Item.TimeStamp = ItemSP.TimeStampFieldValue
        Sydadex.Shared.Log.WriteSPLog(Sydadex.Shared.Log.LevelType.Debug, , "GruppiArticoli AddItem", ItemSP.ParamNames, ItemSP.ParamValues)
    End Sub

    Public Sub UpdItem(ByRef Item As GruppoArticoli)
        Dim ItemSP As New MSSqlServer.SqlDBStoredProc("uspUpdGruppoArt", "@TimeStampCol")

        With ItemSP
            .ParamNames = New String() {"@IDGruppoArt", "@Codice", "@Descrizione", "@OriginalTimeStampCol", "@TimeStampCol"}
            ' Item.TimeStamp fills both the @OriginalTimeStampCol and @TimeStampCol slots; only
            ' the latter is the returned field, read back into Item after the call.
            .ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, Item.TimeStamp, Item.TimeStamp}
        End With

        _MSSqlServer.ExecStoredProcedure(ItemSP, _DBConn, , 360)
        Item.TimeStamp = ItemSP.TimeStampFieldValue
        Sydadex.Shared.Log.WriteSPLog(Sydadex.Shared.Log.LevelType.Debug, , "GruppiArticoli UpdItem", ItemSP.ParamNames, ItemSP.ParamValues)
    End Sub

    ''' <summary>
    ''' Sends the key and the timestamp held by Item; the item is not reset afterwards.
    ''' </summary>
    Public Sub DelItem(ByRef Item As GruppoArticoli)
        Dim ItemSP As New MSSqlServer.SqlDBStoredProc("uspDelGruppoArt")

        With ItemSP
            .ParamNames = New String() {"@IDGruppoArt", "@TimeStampCol"}
            .ParamValues = New Object() {Item.ID, Item.TimeStamp}
        End With

        _MSSqlServer.ExecStoredProcedure(ItemSP, _DBConn, , 360)
        Sydadex.Shared.Log.WriteSPLog(Sydadex.Shared.Log.LevelType.Debug, , "GruppiArticoli DelItem", ItemSP.ParamNames, ItemSP.ParamValues)
    End Sub

#End Region

    ''' <summary>
    ''' Checks run in order and stop at the first failure, so an item with a duplicate code and an
    ''' empty description reports CodiceNonUnivoco. The item's own ID is passed with the code to the
    ''' base class's CheckUniqueItemCod. A description of blanks only is not empty and passes.
    ''' </summary>
    Public Function CheckItem(ByRef Item As GruppoArticoli) As CheckItemResult

        If Not Me.CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return CheckItemResult.CodiceNonUnivoco
        End If

        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK
    End Function

    Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' The table name is passed twice, and Codice is named as the code column for the base
        ' class.
        MyBase.New(DBParams, "GruppoArticoli", "GruppoArticoli", "IDGruppoArt", "Codice", New String() {"IDGruppoArt"})
    End Sub

#Region "Strutture"

    Public Structure GruppoArticoli
        Public ID As Int32
        Public Codice As String
        Public Descrizione As String
        Public TimeStamp As Object

        ''' <summary>
        ''' ID -1 marks a group not yet stored, the same value GetItemID returns for an unknown
        ''' code.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.TimeStamp = Nothing
        End Sub

    End Structure

#End Region

#Region "Enumeratori"

    ''' <summary>
    ''' Values are implicit: OK is 0, CodiceNonUnivoco 1 and DescrizioneObbligatoria 2. This enum is
    ''' distinct from FornPuntiVendita.CheckItemResult.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        CodiceNonUnivoco
        DescrizioneObbligatoria
    End Enum

#End Region

End Class
