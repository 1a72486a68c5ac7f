Imports Sydadex.Base.Enumerati

''' <summary>
''' Nazioni looks countries up from a cache loaded once (the default) or straight from the table.
''' </summary>
Public Class NazioniTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Writes straight to the table, going around the class and its cache.
    ''' </summary>
    Private Sub AddNazione(Sigla As String, Descrizione As String)
        _DB.Exec("INSERT INTO Nazione (Sigla, Descrizione) VALUES (@P0, @P1)", Sigla, Descrizione)
    End Sub

    <Fact>
    Public Sub CachedLookupsAnswerFromTheFirstLoad()
        AddNazione("XA", "Paese A ")
        AddNazione("XB", "Paese B")
        Using Naz As New Nazioni(_DB.DBParams, Lingua.ITALIANO)
            Dim IDA = Naz.GetItemID("XA"), IDB = Naz.GetItemID("XB")
            Assert.True(IDA > 0 AndAlso IDB > 0 AndAlso IDA <> IDB)
            ' The description is trimmed: "Paese A " reads back as "Paese A".
            Assert.Equal("Paese A", Naz.GetDescrizione(IDA))
            Assert.Equal("XB", Naz.GetSigla(IDB))
            Assert.Equal(-1, Naz.GetItemID("ZZ"))
            ' Unknown IDs give empty strings, not Nothing.
            Assert.Equal(String.Empty, Naz.GetDescrizione(-1))
            Assert.Equal(String.Empty, Naz.GetSigla(-1))

            AddNazione("XC", "Paese C")
            ' XC was added after the cache loaded, so the cached instance does not find it.
            Assert.Equal(-1, Naz.GetItemID("XC"))
            ' In cached mode, ItemList returns the same table object whatever columns and filter
            ' are passed.
            Assert.Same(Naz.ItemList(), Naz.ItemList({"IDNazione"}, "Sigla = 'XA'"))
        End Using
    End Sub

    <Fact>
    Public Sub UncachedLookupsReadTheTable()
        ' The third argument, False, turns the cache off. Each look-up then reads the table and
        ' sees rows added after construction.
        Using Naz As New Nazioni(_DB.DBParams, Lingua.ITALIANO, False)
            Assert.Equal(-1, Naz.GetItemID("YA"))
            AddNazione("YA", "Paese Y")
            Dim ID = Naz.GetItemID("YA")
            Assert.True(ID > 0)
            Assert.Equal("Paese Y", Naz.GetDescrizione(ID))
            Assert.Equal("YA", Naz.GetSigla(ID))
            Assert.Equal(String.Empty, Naz.GetDescrizione(-1))
            Assert.Equal(String.Empty, Naz.GetSigla(-1))
            Dim DT = Naz.ItemList({"IDNazione", "Sigla"}, "Sigla = 'YA'")
            Assert.Equal(ID, CInt(DT.Rows.Cast(Of DataRow).Single()("IDNazione")))
        End Using
    End Sub

End Class
