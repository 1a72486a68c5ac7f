Imports System.Data.SqlClient
Imports System.IO
Imports Sydadex.Base.Enumerati
Imports Sydadex.[Shared]
Imports R = Sydadex.Base.Enumerati.ClientiFatt_CheckItemResult

''' <summary>
''' ClientiFatt end to end (view fields, lookups by VAT number and fiscal code, the direct
''' single-column updates), its CheckItem rules, and the portal password kept encoded and out of the log.
''' </summary>
<Collection("Log.FilePath")>
Public Class ClientiFattTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The fixture database is shared by the three tests. The class's Collection attribute puts it
    ''' in the xUnit collection named "Log.FilePath", whose tests do not run in parallel with one
    ''' another.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>A new Italian company that passes every e-invoicing check.</summary>
    Private Shared Function Valid(Codice As String) As ClientiFatt.ClienteFatt
        Dim C As New ClientiFatt.ClienteFatt
        C.SetDefault()
        C.Codice = Codice
        C.RagioneSociale = "Alfa Srl"
        C.Indirizzo = "Via Roma 1" : C.CAP = "20100" : C.Citta = "Milano" : C.Provincia = "MI"
        C.IDNazione = 1 : C.FatturaPA_IDNazione = 1 : C.SiglaNazione = "IT"
        ' A seven-character code passes under the default recipient type. Under
        ' CODICE_DESTINATARIO_SDI it is six characters that pass, and seven are rejected.
        C.FatturaPA_Codice = "ABC1234"
        ' This VAT number passes the correctness check. In CheckItemRules the stored customer
        ' holds it, so a second use gets PARTITA_IVA_NON_UNIVOCA.
        C.PartitaIVA = "01234567897"
        C.FatturaPA_EsigibilitaIVA = ClienteFatt_FatturaPA_EsigibilitaIVA.IMMEDIATA
        Return C
    End Function

    <Fact>
    Public Sub KeepsCustomers()
        ' The Italian nation row is inserted here and its ID read back, so the nation
        ' abbreviations returned by GetItem can be checked.
        _DB.Exec("INSERT INTO Nazione (Sigla, Descrizione) VALUES (@P0, @P1)", "IT", "Italia")
        Dim IDIT = CInt(_DB.Exec("SELECT IDNazione FROM Nazione WHERE Sigla = @P0", "IT"))
        ' The cluster and agent are saved in their own Using block before any customer, so their
        ' IDs exist when referenced.
        Dim Cluster As New ClusterPrezzi.ClusterPrezzo
        Cluster.SetDefault() : Cluster.Codice = "CL-1" : Cluster.Descrizione = "Listino 1"
        Dim Agente As New Agenti.Agente
        Agente.SetDefault() : Agente.Codice = "AG-1" : Agente.Descrizione = "Agente 1"
        Using CP As New ClusterPrezzi(_DB.DBParams), Ag As New Agenti(_DB.DBParams)
            CP.AddItem(Cluster)
            Ag.AddItem(Agente)
        End Using

        Using Cli As New ClientiFatt(_DB.DBParams), Ag As New Agenti(_DB.DBParams)
            Dim Rossi = Valid("CF-ROSSI"), Bianchi = Valid("CF-BIANCHI")
            ' Only the company customer references the inserted nation and cluster. The read below
            ' expects "IT" for both nation abbreviations and the cluster code "CL-1", which come
            ' from those rows rather than from fields set on the customer.
            Rossi.IDNazione = IDIT : Rossi.FatturaPA_IDNazione = IDIT : Rossi.IDClusterPrezzi = Cluster.ID : Rossi.PartitaIVA = "07654321095"
            Rossi.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_DESTINATARIO_SDI : Rossi.FatturaPA_Codice = "SDI123"
            Rossi.PortaleB2B_CodLingua = Lingua.INGLESE : Rossi.CodPrezzo = 3 : Rossi.ScontoPerc = "5+2" : Rossi.SoloOrdini = True
            ' The private customer has no VAT number, only a fiscal code, and splits the name over
            ' RagioneSociale and Cognome. Nominativo joins them with a blank.
            Bianchi.RagioneSociale = "Anna" : Bianchi.Cognome = "Bianchi" : Bianchi.PartitaIVA = String.Empty
            Bianchi.CodiceFiscale = "BNBVDJ34O84I337K" : Bianchi.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.PRIVATO
            Cli.AddItem(Rossi)
            Cli.AddItem(Bianchi)
            Assert.True(Rossi.ID > 0 AndAlso Bianchi.ID > Rossi.ID)

            Dim Read = Cli.GetItem(Rossi.ID)
            Assert.Equal({"CF-ROSSI", "Alfa Srl", "07654321095", "SDI123", "5+2", "IT", "IT", "CL-1"},
                         {Read.Codice, Read.RagioneSociale, Read.PartitaIVA, Read.FatturaPA_Codice, Read.ScontoPerc, Read.SiglaNazione, Read.FatturaPA_SiglaNazione, Read.CodClusterPrezzi})
            Assert.Equal(ClienteFatt_FatturaPA_Tipo.CODICE_DESTINATARIO_SDI, Read.FatturaPA_CodTipo)
            Assert.Equal(ClienteFatt_FatturaPA_EsigibilitaIVA.IMMEDIATA, Read.FatturaPA_EsigibilitaIVA)
            Assert.Equal(Lingua.INGLESE, Read.PortaleB2B_CodLingua)
            Assert.Equal(CShort(3), Read.CodPrezzo)
            ' DocVendCreaNoteRif and PrezziNettoIVA are not set in this test, so their values come
            ' from defaults.
            Assert.True(Read.SoloOrdini AndAlso Read.DocVendCreaNoteRif AndAlso Not Read.PrezziNettoIVA)
            Assert.Equal("Anna Bianchi", Cli.GetItem(Bianchi.ID).Nominativo)

            ' GetItemID(VAT, fiscal code) finds the company by VAT alone and the private customer
            ' by fiscal code alone. It still finds the fiscal code when the VAT number given
            ' matches nobody, and returns -1 when only an unknown VAT number is given.
            Assert.Equal(Rossi.ID, Cli.GetItemID("07654321095", String.Empty))
            Assert.Equal(Bianchi.ID, Cli.GetItemID(String.Empty, "BNBVDJ34O84I337K"))
            Assert.Equal(Bianchi.ID, Cli.GetItemID("12345678903", "BNBVDJ34O84I337K"))
            Assert.Equal(-1, Cli.GetItemID("12345678903", String.Empty))
            ' Code uniqueness is reported even with both flags False.
            Assert.Equal(R.CODICE_NON_UNIVOCO, Cli.CheckItem(Valid("CF-ROSSI"), False, False))

            Read.Descrizione = "Cliente storico"
            Cli.UpdItem(Read)
            Assert.Equal("Cliente storico", Cli.GetItem(Rossi.ID).Descrizione)

            ' These three calls write single columns without going through UpdItem. They do change
            ' the row version, so Read, taken earlier, is stale afterwards, as the later failing
            ' UpdItem shows.
            Cli.SetExportFlag(Rossi.ID)
            Cli.SetIDAssortimentoArt(Rossi.ID, 5)
            Cli.SetIDAgente(Rossi.ID, Agente.ID)
            Assert.True(CBool(_DB.Exec("SELECT FLEsportato FROM ClienteFatturazione WHERE IDClienteFatt = @P0", Rossi.ID)))
            Dim Again = Cli.GetItem(Rossi.ID)
            Assert.Equal({5, Agente.ID}, {Again.IDAssortimentoArt, Again.IDAgente})
            ' The agent's NumCliFatt counts the customers assigned to it, here just the one.
            Assert.Equal(1, Ag.GetItem(Agente.ID).NumCliFatt)
            Assert.Throws(Of SqlException)(Sub() Cli.UpdItem(Read))
            ' The DDT print type was never set on this customer, so DESCR_ART_CLI is its default.
            ' An unknown ID gives NON_DEFINITO.
            Assert.Equal(ClienteFatt_TipoStampaDDT.DESCR_ART_CLI, Cli.GetCodTipoStampaDDT(Rossi.ID))
            Assert.Equal(ClienteFatt_TipoStampaDDT.NON_DEFINITO, Cli.GetCodTipoStampaDDT(-5))

            Cli.DelItem(Bianchi)
            Assert.Equal(-1, Cli.GetItem(Bianchi.ID).ID)
            ' Deleting the private customer also makes the fiscal-code lookup return -1.
            Assert.Equal(-1, Cli.GetItemID(String.Empty, "BNBVDJ34O84I337K"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRules()
        Using Cli As New ClientiFatt(_DB.DBParams)
            ' The stored customer occupies this VAT number and this fiscal code, so later items
            ' reusing them hit the uniqueness results.
            Dim Stored = Valid("CK-STORED")
            Stored.CodiceFiscale = "RSSMRA80A01H501U"
            Cli.AddItem(Stored)
            ' The first flag requires a code and the second enables the billing and e-invoicing
            ' checks. The stored item checked against itself passes both.
            Assert.Equal(R.OK, Cli.CheckItem(Stored, True, True))

            ' A different VAT number avoids the uniqueness error, so only the missing code is
            ' reported, and only when the first flag is True.
            Dim C = Valid(String.Empty) : C.PartitaIVA = "12345678903"
            Assert.Equal(R.CODICE_MANCANTE, Cli.CheckItem(C, True, True))
            Assert.Equal(R.OK, Cli.CheckItem(C, False, True))
            ' RagioneSociale is required even when the code check is off.
            C.RagioneSociale = String.Empty : Assert.Equal(R.DESCR_1_MANCANTE, Cli.CheckItem(C, False, True))

            ' Without e-invoicing, or for order-only customers, no billing data is required.
            C = Valid("CK-1") : C.Indirizzo = String.Empty : C.PartitaIVA = String.Empty
            ' With the second flag False, the missing address and VAT number pass. With SoloOrdini
            ' set, they pass even with the flag True.
            Assert.Equal(R.OK, Cli.CheckItem(C, True, False))
            C.SoloOrdini = True : Assert.Equal(R.OK, Cli.CheckItem(C, True, True))

            ' A CAP of one blank counts as missing, so the billing fields are trimmed before the
            ' check.
            C = Valid("CK-1") : C.CAP = " " : Assert.Equal(R.DATI_FATTURAZIONE_MANCANTI, Cli.CheckItem(C, True, True))
            C = Valid("CK-1") : C.IDNazione = -1 : Assert.Equal(R.DATI_FATTURAZIONE_MANCANTI, Cli.CheckItem(C, True, True))
            C = Valid("CK-1") : C.Provincia = String.Empty : Assert.Equal(R.DATI_FATTURAZIONE_MANCANTI, Cli.CheckItem(C, True, True))
            ' The e-invoicing nation is checked separately from the address nation and gets its
            ' own result.
            C = Valid("CK-1") : C.FatturaPA_IDNazione = -1 : Assert.Equal(R.DATI_FATTURA_ELETTR_MANCANTI, Cli.CheckItem(C, True, True))
            C = Valid("CK-1") : C.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.NON_DEFINITO
            Assert.Equal(R.DATI_FATTURA_ELETTR_TIPO_MANCANTE, Cli.CheckItem(C, True, True))
            ' A code of blanks only counts as missing, which is a different result from a code of
            ' the wrong form.
            C = Valid("CK-1") : C.FatturaPA_Codice = "  " : Assert.Equal(R.DATI_FATTURA_ELETTR_CODICE_MANCANTE, Cli.CheckItem(C, True, True))
            ' Six characters under the default type are rejected. Switching to
            ' CODICE_DESTINATARIO_SDI makes six valid and seven wrong; the VAT number is changed
            ' so uniqueness does not interfere.
            C = Valid("CK-1") : C.FatturaPA_Codice = "ABC123" : Assert.Equal(R.DATI_FATTURA_ELETTR_CODICE_NON_CORRETTO, Cli.CheckItem(C, True, True))
            C.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_DESTINATARIO_SDI : C.PartitaIVA = "12345678903"
            Assert.Equal(R.OK, Cli.CheckItem(C, True, True))
            C.FatturaPA_Codice = "ABC1234" : Assert.Equal(R.DATI_FATTURA_ELETTR_CODICE_NON_CORRETTO, Cli.CheckItem(C, True, True))

            C = Valid("CK-1") : C.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.PRIVATO : C.PartitaIVA = String.Empty
            ' The PRIVATO type asks for no VAT number but does require a surname.
            Assert.Equal(R.COGNOME_MANCANTE, Cli.CheckItem(C, True, True))
            C.Cognome = "Verdi" : Assert.Equal(R.OK, Cli.CheckItem(C, True, True))

            ' The VAT number is checked for missing, then correctness, then uniqueness. After that
            ' the fiscal code is checked for correctness, then uniqueness, and an unused valid one
            ' gives OK.
            C = Valid("CK-1") : C.PartitaIVA = String.Empty : Assert.Equal(R.PARTITA_IVA_MANCANTE, Cli.CheckItem(C, True, True))
            C.PartitaIVA = "01234567890" : Assert.Equal(R.PARTITA_IVA_NON_CORRETTA, Cli.CheckItem(C, True, True))
            C.PartitaIVA = "01234567897" : Assert.Equal(R.PARTITA_IVA_NON_UNIVOCA, Cli.CheckItem(C, True, True))
            C.PartitaIVA = "12345678903" : C.CodiceFiscale = "RSSMRA80A01H501X"
            Assert.Equal(R.CODICE_FISCALE_NON_CORRETTO, Cli.CheckItem(C, True, True))
            C.CodiceFiscale = "RSSMRA80A01H501U" : Assert.Equal(R.CODICE_FISCALE_NON_UNIVOCO, Cli.CheckItem(C, True, True))
            C.CodiceFiscale = "VRDGPP70C10L219Q" : Assert.Equal(R.OK, Cli.CheckItem(C, True, True))

            ' A foreign customer needs no province and no valid VAT number, but the standard code XXXXXXX.
            C = Valid("CK-1") : C.SiglaNazione = "FR" : C.Provincia = String.Empty : C.PartitaIVA = "FR123"
            ' With nation FR, the missing province and the free-form VAT number pass, but the
            ' recipient code must be the fixed foreign value.
            Assert.Equal(R.DATI_FATTURA_ELETTR_CODICE_ESTERO_NON_CORRETTO, Cli.CheckItem(C, True, True))
            C.FatturaPA_Codice = "XXXXXXX" : Assert.Equal(R.OK, Cli.CheckItem(C, True, True))

            ' An undefined VAT chargeability is reported as missing. A PEC value in the wrong form
            ' gets its own result.
            C = Valid("CK-1") : C.PartitaIVA = "12345678903" : C.FatturaPA_EsigibilitaIVA = ClienteFatt_FatturaPA_EsigibilitaIVA.NON_DEFINITO
            Assert.Equal(R.DATI_FATTURA_ELETTR_ESIGIBILITA_IVA_MANCANTE, Cli.CheckItem(C, True, True))
            C = Valid("CK-1") : C.PartitaIVA = "12345678903" : C.FatturaPA_IndirizzoPEC = "pec.example.it"
            Assert.Equal(R.DATI_FATTURA_ELETTR_PEC_NON_CORRETTA, Cli.CheckItem(C, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub PortalPasswordIsStoredEncodedAndMaskedInTheLog()
        ' Log.FilePath is shared state. It is pointed at a fresh temporary file so this test reads
        ' only its own log lines.
        Dim LogFile = Path.GetTempFileName()
        Log.FilePath = LogFile
        Try
            Using Cli As New ClientiFatt(_DB.DBParams)
                Dim C = Valid("PW-1")
                C.PortaleB2B_Password = "Segreta-1"
                Cli.AddItem(C)
                ' This table column is named Portale_Password, whereas the destinations table uses
                ' PortaleB2B_Password.
                Dim Stored = _DB.Exec("SELECT Portale_Password FROM ClienteFatturazione WHERE IDClienteFatt = @P0", C.ID).ToString
                Assert.NotEmpty(Stored)
                Assert.DoesNotContain("Segreta", Stored)
                Dim Read = Cli.GetItem(C.ID)
                Assert.Equal("Segreta-1", Read.PortaleB2B_Password)
                Read.PortaleB2B_Password = "Segreta-2"
                Cli.UpdItem(Read)
                Assert.Equal("Segreta-2", Cli.GetItem(C.ID).PortaleB2B_Password)

                ' Each save must log a line with its description, the customer code and the
                ' password parameter masked as '***'. No line may hold the plain password or its
                ' stored encoded form.
                Dim Lines = File.ReadAllLines(LogFile)
                For Each Description In {"ClientiFatt AddItem", "ClientiFatt UpdItem"}
                    Assert.Contains(Lines, Function(L) L.Contains(Description) AndAlso L.Contains("@Portale_Password='***'") AndAlso L.Contains("PW-1"))
                Next
                Assert.DoesNotContain(Lines, Function(L) L.Contains("Segreta") OrElse L.Contains(Stored))
            End Using
        Finally
            ' The log path is reset before the file is deleted, in the Finally block, so logging
            ' does not keep pointing at a removed file.
            Log.FilePath = Nothing
            File.Delete(LogFile)
        End Try
    End Sub

End Class
