Imports System.Data.SqlClient

''' <summary>PuntiVendita: stores, their view, check rules, lookups and dated setters.</summary>
Public Class PuntiVenditaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture instance serves every test in this class, so rows written by one test stay for
    ''' the others. The tests keep apart by using different store codes.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved store from defaults, the given code and a non-empty description. It
    ''' therefore passes the code and description rules of CheckItem unless a test clears them. It
    ''' gets its ID only when AddItem runs.
    ''' </summary>
    Friend Shared Function NewPV(Codice As String) As PuntiVendita.PuntoVendita
        Dim P As New PuntiVendita.PuntoVendita
        P.SetDefault()
        P.Codice = Codice
        P.Descrizione = "Negozio " & Codice
        Return P
    End Function

    ''' <summary>Adds a country (the library only reads Nazione) and returns its ID.</summary>
    Friend Shared Function AddNazione(DB As StandInFixture, Sigla As String) As Integer
        ' The same parameter fills both Sigla and Descrizione, and the ID is then read back by
        ' Sigla, so each Sigla should be added only once per database.
        DB.Exec("INSERT INTO Nazione (Sigla, Descrizione) VALUES (@P0, @P0)", Sigla)
        Return CInt(DB.Exec("SELECT IDNazione FROM Nazione WHERE Sigla = @P0", Sigla))
    End Function

    <Fact>
    Public Sub KeepsStores()
        Dim IT = AddNazione(_DB, "IT"), FR = AddNazione(_DB, "FR")
        Using PVs As New PuntiVendita(_DB.DBParams)
            Dim Roma = NewPV("ROMA"), Lione = NewPV("LIONE")
            With Roma
                .IDClusterPrezzi = 7 : .CapitaleSociale = 10000.5D : .IDNazioneSede = IT : .FatturaPA_IDNazione = FR
                .CAP = "00100" : .Indirizzo = "Via Roma 1" : .PartitaIVA = "01234567897" : .CodiceFiscale = "RSRLWX43Y41X667P"
                .CodChiusuraSettimanale = [Shared].DateFunction.WeekDays.Lunedi
                .FatturaPA_RegimeFiscale = Base.Enumerati.PuntoVendita_FatturaPA_RegimeFiscale.RF02
                ' The DDT suffix is saved with a trailing space, and GetSuffissoDDT later returns
                ' "D", so that getter trims.
                .DocVendSuffissoDDT = "D " : .DocVendSuffissoFattAcc = "FA" : .DocVendSuffissoFattDiff = "FD"
                .DocVendSuffissoNotaCredito = "NC" : .DocVendSuffissoResoMerce = "RM" : .DocVendSuffissoPreventivo = "PR"
            End With
            Lione.MagEsterno = True
            Lione.CodModelloCasse = Base.Enumerati.PuntoVendita_CodModelloCasse.Nessuno
            PVs.AddItem(Roma)
            PVs.AddItem(Lione)
            ' AddItem writes the new key back into each object, and keys grow in insert order.
            Assert.True(Roma.ID > 0 AndAlso Lione.ID > Roma.ID)

            Dim Read = PVs.GetItem(Roma.ID)
            Assert.Equal({"ROMA", "00100", "Via Roma 1", "IT", "FR", "RM"},
                         {Read.Codice, Read.CAP, Read.Indirizzo, Read.SiglaNazioneSede, Read.FatturaPA_SiglaNazione, Read.DocVendSuffissoResoMerce})
            Assert.Equal(10000.5D, Read.CapitaleSociale)
            Assert.Equal([Shared].DateFunction.WeekDays.Lunedi, Read.CodChiusuraSettimanale)
            Assert.Equal(Base.Enumerati.PuntoVendita_FatturaPA_RegimeFiscale.RF02, Read.FatturaPA_RegimeFiscale)
            ' A deactivation date that was never set reads back as 1 January 1900, not Nothing.
            ' FindsTheFirstActiveStore shows that this value still counts as active.
            Assert.Equal(#1/1/1900#, Read.DataDisattivazione)

            Read.Descrizione = "Roma centro"
            PVs.UpdItem(Read)
            Assert.Equal("Roma centro", PVs.GetItem(Roma.ID).Descrizione)
            ' Roma still holds the time stamp from its insert, which the update above replaced.
            ' Both UpdItem and DelItem are therefore refused with SqlException instead of touching
            ' the newer row.
            Roma.Descrizione = "stale"
            Assert.Throws(Of SqlException)(Sub() PVs.UpdItem(Roma))
            Assert.Throws(Of SqlException)(Sub() PVs.DelItem(Roma))

            ' A new store reusing an existing code gives CodicePresente. The saved store checked
            ' against itself gives Ok, so the duplicate search leaves out the item's own ID.
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.CodicePresente, PVs.CheckItem(NewPV("LIONE"), False))
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.Ok, PVs.CheckItem(Read, False))

            ' With Nothing for the codice fiscale, the match is on partita IVA alone. A different
            ' codice fiscale gives -1 even though the partita IVA matches.
            Assert.Equal(Roma.ID, PVs.GetItemID("01234567897", "RSRLWX43Y41X667P"))
            Assert.Equal(Roma.ID, PVs.GetItemID("01234567897", Nothing))
            Assert.Equal(-1, PVs.GetItemID("01234567897", "BNBVDJ34O84I337K"))
            Assert.Equal("LIONE", PVs.GetItemCode(Lione.ID))
            Assert.Equal(7, PVs.GetClusterID(Roma.ID))
            ' Each single-field lookup has its own result for an unknown ID: -1 for the cluster,
            ' False for the warehouse flag and an empty string for the suffixes.
            Assert.Equal(-1, PVs.GetClusterID(999))
            Assert.Equal("01234567897", PVs.GetPartitaIVA(Roma.ID))
            Assert.True(PVs.IsMagEsterno(Lione.ID))
            Assert.False(PVs.IsMagEsterno(Roma.ID) OrElse PVs.IsMagEsterno(999))
            ' Roma never set a register model, so GeneratoreSW3 is what a new store gets by
            ' default.
            Assert.Equal(Base.Enumerati.PuntoVendita_CodModelloCasse.GeneratoreSW3, PVs.GetCodModelloCasse(Roma.ID))
            Assert.Equal(Base.Enumerati.PuntoVendita_CodModelloCasse.Nessuno, PVs.GetCodModelloCasse(Lione.ID))
            Assert.Equal({"D", "FA", "FD", "NC", "RM", "PR"},
                         {PVs.GetSuffissoDDT(Roma.ID), PVs.GetSuffissoFattAcc(Roma.ID), PVs.GetSuffissoFattDiff(Roma.ID),
                          PVs.GetSuffissoNotaCredito(Roma.ID), PVs.GetSuffissoResoMerce(Roma.ID), PVs.GetSuffissoPreventivo(Roma.ID)})
            Assert.Equal(String.Empty, PVs.GetSuffissoResoMerce(999))

            ' Lione was never updated, so its stamp is current and the delete goes through.
            ' GetItem on the removed key then returns an item whose ID is -1, not Nothing.
            PVs.DelItem(Lione)
            Assert.Equal(-1, PVs.GetItem(Lione.ID).ID)
            Assert.Equal(Roma.ID, PVs.GetItem(Roma.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRules()
        Using PVs As New PuntiVendita(_DB.DBParams)
            Dim Saved = NewPV("CHK-1")
            PVs.AddItem(Saved)
            ' Passing True for a store whose e-invoice export was left at its default still gives
            ' Ok.
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.Ok, PVs.CheckItem(Saved, True))
            ' Each case below breaks one rule on an otherwise valid store, so the result names
            ' that rule.
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.CodiceMancante, PVs.CheckItem(NewPV(""), False))
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.CodicePresente, PVs.CheckItem(NewPV("CHK-1"), False))
            Dim P = NewPV("CHK-2")
            P.Descrizione = ""
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.DescrizioneMancante, PVs.CheckItem(P, False))
            P = NewPV("CHK-2")
            P.IndirizzoEMail = "negozio.it"
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.EMailKO, PVs.CheckItem(P, False))

            ' E-invoice rules, one missing datum at a time, only when both switches are on.
            P = NewPV("CHK-2")
            P.FatturaPA_AbilitaExport = True
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.Ok, PVs.CheckItem(P, False))
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto, PVs.CheckItem(P, True))
            ' Street, postcode and city alone do not satisfy the address rule.
            P.IndirizzoSede = "Via Po 2" : P.CAPSede = "10100" : P.CittaSede = "Torino"
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto, PVs.CheckItem(P, True))
            ' With IT as the nation the address rule still fails; what IT also needs is supplied
            ' further down, together with the province.
            P.IDNazioneSede = 1 : P.SiglaNazioneSede = "IT"
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto, PVs.CheckItem(P, True))
            ' With FR the address rule passes without a province, and the check stops at the
            ' nation rule instead.
            P.SiglaNazioneSede = "FR"
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_NazioneRichiesta, PVs.CheckItem(P, True))
            P.SiglaNazioneSede = "IT" : P.ProvinciaSede = "TO" : P.FatturaPA_IDNazione = 1
            ' A code made only of blanks counts as missing.
            P.FatturaPA_Codice = "  "
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_CodiceMancante, PVs.CheckItem(P, True))
            ' A six-character code gives CodiceErrato, while the padded seven-character one moves
            ' on to the regime check. That check rejects the default regime until RF01 is set.
            P.FatturaPA_Codice = "ABC123"
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_CodiceErrato, PVs.CheckItem(P, True))
            P.FatturaPA_Codice = " ABC1234 "
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_RegimeFiscaleErrato, PVs.CheckItem(P, True))
            P.FatturaPA_RegimeFiscale = Base.Enumerati.PuntoVendita_FatturaPA_RegimeFiscale.RF01
            Assert.Equal(Base.Enumerati.PuntoVendita_CheckItemResult.Ok, PVs.CheckItem(P, True))
        End Using
    End Sub

    <Fact>
    Public Sub DatesAndProgressiveAreWrittenAndReadBack()
        Using PVs As New PuntiVendita(_DB.DBParams)
            Dim P = NewPV("DATE-1")
            PVs.AddItem(P)
            Dim Quando As New Date(2024, 3, 5, 14, 30, 45, 500)
            PVs.SetECommDataRicezioneOrdini(P.ID, Quando)
            PVs.SetECommDataInvioVariazioni(P.ID, Quando.AddDays(1))
            PVs.SetUltimaDataImportDocVend(P.ID, Quando)
            Dim Read = PVs.GetItem(P.ID)
            ' Both e-commerce dates come back without milliseconds, so 14:30:45.5 reads as
            ' 14:30:45. The last import date keeps its full value.
            Assert.Equal(New Date(2024, 3, 5, 14, 30, 45), Read.ECommDataRicezioneOrdini)
            Assert.Equal(New Date(2024, 3, 6, 14, 30, 45), Read.ECommDataInvioVariazioni)
            Assert.Equal(Quando, PVs.GetUltimaDataImportDocVend(P.ID))

            ' A new store's send progressive is 0. The update returns 1 when it changed an
            ' existing store and 0 for an unknown ID such as 999.
            Assert.Equal(0, PVs.GetFatturaPA_ProgressivoInvio(P.ID))
            Assert.Equal(1, PVs.UpdFatturaPA_ProgressivoInvio(P.ID, 41))
            Assert.Equal(41, PVs.GetFatturaPA_ProgressivoInvio(P.ID))
            Assert.Equal(0, PVs.UpdFatturaPA_ProgressivoInvio(999, 5))
        End Using
    End Sub

End Class

''' <summary>GetItemID() and GetItemCode() need a database of their own: they find the first active store.</summary>
Public Class PuntiVenditaFirstStoreTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' This class has its own fixture instance, so its database holds only the stores added here.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    <Fact>
    Public Sub FindsTheFirstActiveStore()
        Using PVs As New PuntiVendita(_DB.DBParams)
            Assert.Equal(-1, PVs.GetItemID())
            Assert.Equal(String.Empty, PVs.GetItemCode())
            Dim Esterno = PuntiVenditaTests.NewPV("EXT"), Chiuso = PuntiVenditaTests.NewPV("OLD"), Aperto = PuntiVenditaTests.NewPV("NEW")
            ' An external-warehouse store and a store deactivated in the past are both passed
            ' over, so there is still no match.
            Esterno.MagEsterno = True
            PVs.AddItem(Esterno)
            PVs.AddItem(Chiuso)
            _DB.Exec("UPDATE PuntoVendita SET DataDisattivazione = @P0 WHERE IDPV = @P1", #2020-01-01#, Chiuso.ID)
            Assert.Equal(-1, PVs.GetItemID())
            PVs.AddItem(Aperto)
            Assert.Equal(Aperto.ID, PVs.GetItemID())
            ' A deactivation date in the future leaves the store active, so GetItemCode still
            ' returns its code.
            _DB.Exec("UPDATE PuntoVendita SET DataDisattivazione = @P0 WHERE IDPV = @P1", #2050-12-31#, Aperto.ID)
            Assert.Equal("NEW", PVs.GetItemCode())
        End Using
    End Sub

End Class
