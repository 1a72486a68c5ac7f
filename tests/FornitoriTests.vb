Imports System.Data.SqlClient

''' <summary>Fornitori: suppliers, their check rules (codes, VAT number, fiscal code) and lookups.</summary>
Public Class FornitoriTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Friend Shared, so other classes of the test assembly can use it. The description is
    ''' "Fornitore " followed by the code, and VAT number and fiscal code default to empty strings.
    ''' </summary>
    Friend Shared Function NewFornitore(Codice As String, Optional PartitaIVA As String = "", Optional CodiceFiscale As String = "") As Fornitori.Fornitore
        Dim F As New Fornitori.Fornitore
        F.SetDefault()
        F.Codice = Codice
        F.Descrizione = "Fornitore " & Codice
        F.PartitaIVA = PartitaIVA
        F.CodiceFiscale = CodiceFiscale
        Return F
    End Function

    <Fact>
    Public Sub KeepsSuppliers()
        Using Forn As New Fornitori(_DB.DBParams)
            Dim Acme = NewFornitore("ACME", "12345678903", "12345678903"), Beta = NewFornitore("BETA")
            With Acme
                ' Sets fields of several types (byte priority, payment schema key, date, enum,
                ' byte array), each of which must survive the database round trip.
                .CodPriorita = 3 : .IDSchemaPagForn = 12 : .DataImportAnag = #5/6/2023 10:20:30 AM#
                ' The file type is built from the number 1 through CType rather than from a named
                ' member.
                .CodTipoFileDoc = CType(1, Base.Enumerati.Fornitore_TipoFileDoc) : .Referente3_IndEMail = "r3@acme.it"
                .Nota = "consegne il lunedi" : .IsEstero = True : .FLVarArtInfo = {1, 2, 3}
            End With
            Forn.AddItem(Acme)
            Forn.AddItem(Beta)
            Assert.True(Acme.ID > 0 AndAlso Beta.ID > Acme.ID)

            Dim Read = Forn.GetItem(Acme.ID)
            Assert.Equal({"ACME", "12345678903", "r3@acme.it", "consegne il lunedi"}, {Read.Codice, Read.PartitaIVA, Read.Referente3_IndEMail, Read.Nota})
            Assert.Equal(CByte(3), Read.CodPriorita)
            Assert.Equal(CType(1, Base.Enumerati.Fornitore_TipoFileDoc), Read.CodTipoFileDoc)
            Assert.Equal(#5/6/2023 10:20:30 AM#, Read.DataImportAnag)
            ' IsCeDi is not set here, so it reads back False.
            Assert.True(Read.IsEstero AndAlso Not Read.IsCeDi)

            Read.Descrizione = "Acme spa"
            Forn.UpdItem(Read)
            Assert.Equal("Acme spa", Forn.GetItem(Acme.ID).Descrizione)
            ' FLVarArtInfo survives an update that did not touch it.
            Assert.Equal(New Byte() {1, 2, 3}, Forn.GetItem(Acme.ID).FLVarArtInfo)
            Acme.Descrizione = "stale"
            ' Acme holds the version from its AddItem, and the update made through Read has moved
            ' the stored version on.
            Assert.Throws(Of SqlException)(Sub() Forn.UpdItem(Acme))
            Assert.Throws(Of SqlException)(Sub() Forn.DelItem(Acme))

            ' The second argument makes the code mandatory and the third turns on the VAT number
            ' and fiscal code rules.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrCodeAlreadyExists, Forn.CheckItem(NewFornitore("BETA"), True, False))
            ' Read passes every rule against its own row, its VAT number and fiscal code included.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.NoErr, Forn.CheckItem(Read, True, True))

            Assert.Equal(Beta.ID, Forn.GetItemID("BETA", False))
            Assert.Equal(-1, Forn.GetItemID("NONE", False))
            ' The one-argument GetItemID finds Acme by the number it was given as both VAT number
            ' and fiscal code; an unknown number gives -1.
            Assert.Equal(Acme.ID, Forn.GetItemID("12345678903"))
            Assert.Equal(-1, Forn.GetItemID("09876543217"))
            ' GetItemIDSchemaPagForn returns the supplier's payment schema key, or -1 for an
            ' unknown supplier.
            Assert.Equal(12, Forn.GetItemIDSchemaPagForn(Acme.ID))
            Assert.Equal(-1, Forn.GetItemIDSchemaPagForn(999))

            ' Beta's version is still the one from AddItem, so its delete succeeds.
            Forn.DelItem(Beta)
            Assert.Equal(-1, Forn.GetItem(Beta.ID).ID)
            Assert.Equal(Acme.ID, Forn.GetItem(Acme.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRules()
        Using Forn As New Fornitori(_DB.DBParams)
            Dim Saved = NewFornitore("CHK-1", "01234567897", "RSRLWX43Y41X667P")
            Forn.AddItem(Saved)
            ' The saved supplier passes all rules, its own VAT number and fiscal code included.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.NoErr, Forn.CheckItem(Saved, True, True))

            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrCodeCanNotBeEmpty, Forn.CheckItem(NewFornitore(""), True, False))
            ' With the code not mandatory, an empty code passes.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.NoErr, Forn.CheckItem(NewFornitore(""), False, False))
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrCodeAlreadyExists, Forn.CheckItem(NewFornitore("CHK-1"), False, False))
            Dim F = NewFornitore("CHK-2")
            F.Descrizione = ""
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrDescrCanNotBeEmpty, Forn.CheckItem(F, True, False))

            ' With e-invoicing: VAT number, then fiscal code, each present, valid (unless foreign) and unique.
            F = NewFornitore("CHK-2", " ", "BNCNNA85M41F205Q")
            ' A VAT number of one space passes without the VAT rules; with them, the same value
            ' counts as empty.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.NoErr, Forn.CheckItem(F, True, False))
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrPartitaIVACanNotBeEmpty, Forn.CheckItem(F, True, True))
            F.PartitaIVA = "01234567890"
            ' "01234567890" is refused as not valid, while "01234567897" is valid but already used
            ' by Saved.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrPartitaIVANotValid, Forn.CheckItem(F, True, True))
            F.PartitaIVA = "01234567897"
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrPartitaIVANotUnique, Forn.CheckItem(F, True, True))
            F.PartitaIVA = "09876543217"
            ' With a fresh, valid VAT number the fiscal code set above is accepted. The VAT number
            ' is settled first and the fiscal code only after.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.NoErr, Forn.CheckItem(F, True, True))
            F.CodiceFiscale = ""
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrCodiceFiscaleCanNotBeEmpty, Forn.CheckItem(F, True, True))
            F.CodiceFiscale = "BNCNNA85M41F205A"
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrCodiceFiscaleNotValid, Forn.CheckItem(F, True, True))
            F.CodiceFiscale = "RSRLWX43Y41X667P"
            ' Saved's fiscal code is refused as not unique.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrCodiceFiscaleNotUnique, Forn.CheckItem(F, True, True))

            Dim Estero = NewFornitore("CHK-3", "FR40303265045", "FR-303265045")
            Estero.IsEstero = True
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.NoErr, Forn.CheckItem(Estero, True, True))
            Estero.PartitaIVA = "01234567897"
            ' Uniqueness still applies to a foreign supplier, so Saved's VAT number is refused.
            Assert.Equal(Base.Enumerati.Fornitore_CheckItemResult.ErrPartitaIVANotUnique, Forn.CheckItem(Estero, True, True))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemCreatesTheSupplierOnce()
        Using Forn As New Fornitori(_DB.DBParams)
            ' With False the look-up does not create. With True the supplier is created once,
            ' later calls return the same key, and the created row has IsCeDi set.
            Assert.Equal(-1, Forn.GetItemIDCeDi(False))
            Dim CeDi = Forn.GetItemIDCeDi(True)
            Assert.True(CeDi > 0)
            Assert.Equal(CeDi, Forn.GetItemIDCeDi(True))
            Assert.True(Forn.GetItem(CeDi).IsCeDi)

            Assert.Equal(-1, Forn.GetItemIDTabacchi(False))
            ' The tobacco supplier is a separate row named "Fornitore Generico Tabacchi". Once
            ' created, the look-up with False finds it.
            Dim Tabacchi = Forn.GetItemIDTabacchi(True)
            Assert.True(Tabacchi > 0 AndAlso Tabacchi <> CeDi)
            Assert.Equal(Tabacchi, Forn.GetItemIDTabacchi(False))
            Assert.Equal("Fornitore Generico Tabacchi", Forn.GetItem(Tabacchi).Descrizione)

            ' Creating by code gives the description "Fornitore " followed by the code.
            Dim Nuovo = Forn.GetItemID("MK-1", True)
            Assert.True(Nuovo > 0)
            Assert.Equal(Nuovo, Forn.GetItemID("MK-1", True))
            Assert.Equal({"MK-1", "Fornitore MK-1"}, {Forn.GetItem(Nuovo).Codice, Forn.GetItem(Nuovo).Descrizione})
        End Using
    End Sub

End Class
