Imports System.Data.SqlClient

''' <summary>
''' ClienteFattDestinazioni end to end (with the portal password stored encoded), its CheckItem
''' rules and the stale row version check of its procedures.
''' </summary>
Public Class ClienteFattDestinazioniTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Destinations from both tests live in this one database, so each test uses its own codes and
    ''' store IDs.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Every destination made here belongs to customer 7 and has a full address, which passes the
    ''' address check. An IDPV of -1 means no store is linked.
    ''' </summary>
    Private Shared Function NewDest(Codice As String, IDPV As Integer) As ClienteFattDestinazioni.ClienteFattDestinazione
        Dim D As New ClienteFattDestinazioni.ClienteFattDestinazione
        D.SetDefault()
        D.IDClienteFatt = 7
        D.Codice = Codice
        D.Descrizione = "Magazzino " & Codice
        D.Indirizzo = "Via Roma 1"
        D.CAP = "20100"
        D.Citta = "Milano"
        D.SiglaProv = "MI"
        D.IDNazione = 1
        D.IDPV = IDPV
        Return D
    End Function

    <Fact>
    Public Sub KeepsDestinations()
        Using Dest As New ClienteFattDestinazioni(_DB.DBParams)
            Dim A = NewDest("DS-A", 101), B = NewDest("DS-B", -1)
            A.PortaleB2B_Password = "Porta-1"
            A.Telefono = "02 123456"
            Dest.AddItem(A)
            Dest.AddItem(B)
            Assert.True(A.ID > 0 AndAlso B.ID > A.ID)

            Dim Read = Dest.GetItem(A.ID)
            ' IndirizzoCompleto is composed as address, " - ", CAP, city and the province in
            ' brackets, as the expected text shows.
            Assert.Equal({"DS-A", "Magazzino DS-A", "02 123456", "Porta-1", "Via Roma 1 - 20100 Milano (MI)"},
                         {Read.Codice, Read.Descrizione, Read.Telefono, Read.PortaleB2B_Password, Read.IndirizzoCompleto})
            Assert.Equal({7, 1, 101}, {Read.IDClienteFatt, Read.IDNazione, Read.IDPV})
            ' The raw column is read straight from the table. It is non-empty and does not contain
            ' the plain password, yet GetItem returned the plain text, so the value is encoded on
            ' write and decoded on read.
            Dim Stored = _DB.Exec("SELECT PortaleB2B_Password FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @P0", A.ID).ToString
            Assert.NotEmpty(Stored)
            Assert.DoesNotContain("Porta-1", Stored)

            Assert.Equal(A.ID, Dest.GetItemIDByIDPV(101))
            Assert.Equal(-1, Dest.GetItemIDByIDPV(999))
            ' A store may be linked to one destination only. A new destination on store 101 gets
            ' IDPVGiaAssociato, while the owner itself checks OK.
            Assert.Equal(ClienteFattDestinazioni.ClienteFattDestinazione_CheckItemResult.IDPVGiaAssociato, Dest.CheckItem(NewDest("DS-C", 101)))
            Assert.Equal(ClienteFattDestinazioni.ClienteFattDestinazione_CheckItemResult.OK, Dest.CheckItem(Read))

            ' The update writes the new password through the same encoding, and the next read
            ' returns it in plain text.
            Read.PortaleB2B_Password = "Porta-2"
            Read.Citta = "Monza"
            Dest.UpdItem(Read)
            Dim Again = Dest.GetItem(A.ID)
            Assert.Equal({"Porta-2", "Monza"}, {Again.PortaleB2B_Password, Again.Citta})

            ' Again is a fresh read, so its row version is current and the delete succeeds. The
            ' deletion also frees store 101, while B, with no store, is unaffected.
            Dest.DelItem(Again)
            Assert.Equal(-1, Dest.GetItem(A.ID).ID)
            Assert.Equal(-1, Dest.GetItemIDByIDPV(101))
            Assert.Equal(B.ID, Dest.GetItem(B.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRulesAndStaleRowVersion()
        Using Dest As New ClienteFattDestinazioni(_DB.DBParams)
            Dim Address = ClienteFattDestinazioni.ClienteFattDestinazione_CheckItemResult.IndirizzoSedeNonCorretto
            ' Each line starts from a fresh valid destination and blanks a single field. Missing
            ' city, CAP, province, address or nation all map to the same IndirizzoSedeNonCorretto.
            Dim D = NewDest("CK-1", -1) : D.Citta = String.Empty : Assert.Equal(Address, Dest.CheckItem(D))
            D = NewDest("CK-1", -1) : D.CAP = String.Empty : Assert.Equal(Address, Dest.CheckItem(D))
            D = NewDest("CK-1", -1) : D.SiglaProv = String.Empty : Assert.Equal(Address, Dest.CheckItem(D))
            D = NewDest("CK-1", -1) : D.Indirizzo = String.Empty : Assert.Equal(Address, Dest.CheckItem(D))
            D = NewDest("CK-1", -1) : D.IDNazione = -1 : Assert.Equal(Address, Dest.CheckItem(D))

            ' A keeps the row version from AddItem. Once Other, a fresh read, is updated, A is
            ' stale: its update and delete both fail, and the stored description remains
            ' "Seconda".
            Dim A = NewDest("ST-A", 202)
            Dest.AddItem(A)
            Dim Other = Dest.GetItem(A.ID)
            Other.Descrizione = "Seconda"
            Dest.UpdItem(Other)
            A.Descrizione = "Terza"
            Assert.Throws(Of SqlException)(Sub() Dest.UpdItem(A))
            Assert.Throws(Of SqlException)(Sub() Dest.DelItem(A))
            Assert.Equal("Seconda", Dest.GetItem(A.ID).Descrizione)
        End Using
    End Sub

End Class
