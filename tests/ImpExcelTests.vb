Imports System.Data.SqlClient
Imports TipoAnag = Sydadex.Anag.ImpExcelAnagInfo.TipoAnag

''' <summary>
''' Spreadsheet-import definitions: headers, column mappings and the fields each kind of import fills.
''' </summary>
Public Class ImpExcelTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewTestata(Tipo As TipoAnag, Descrizione As String) As ImpExcelTestate.ImpExcelTestata
        Dim T As New ImpExcelTestate.ImpExcelTestata
        T.SetDefault()
        T.CodTipo = Tipo : T.Descrizione = Descrizione
        Return T
    End Function

    <Fact>
    Public Sub KeepsImportHeaders()
        Using Testate As New ImpExcelTestate(_DB.DBParams)
            Dim Listino = NewTestata(TipoAnag.ArtForn, "Listino fornitore")
            ' Sets the file, the sheet and the row offset, the keys that an ArtForn import uses,
            ' and the flags and rounding.
            Listino.FullFileName = "C:\import\listino.xlsx" : Listino.NomeFoglio = "Prezzi" : Listino.OffSetRighe = 2
            Listino.IDReparto = 4 : Listino.IDClusterPrezzi = 6 : Listino.IDFornitore = 9
            Listino.RigaTestata = True : Listino.UsaPrezzoVendConsigliato = True : Listino.SpostaCodiciArtForn = True
            Listino.DecArrotondamento = 2 : Listino.Nota = "settimanale"
            Dim Carico = NewTestata(TipoAnag.DocMag, "Carico magazzino")
            Testate.AddItem(Listino)
            Testate.AddItem(Carico)
            Assert.True(Listino.ID > 0 AndAlso Carico.ID > Listino.ID)

            Dim R = Testate.GetItem(Listino.ID)
            Assert.Equal(TipoAnag.ArtForn, R.CodTipo)
            Assert.Equal({"Listino fornitore", "C:\import\listino.xlsx", "Prezzi", "settimanale"}, {R.Descrizione, R.FullFileName, R.NomeFoglio, R.Nota})
            ' Keys not set read back as -1, and the VAT rate checked below reads -1D.
            Assert.Equal({2, 4, 6, 9, -1, -1, -1, -1}, {R.OffSetRighe, R.IDReparto, R.IDClusterPrezzi, R.IDFornitore, R.IDCategoria, R.IDClasse, R.IDAliquotaIVA, R.IDUnitaMisuraAcq})
            Assert.Equal({True, True, True, False, False}, {R.RigaTestata, R.UsaPrezzoVendConsigliato, R.SpostaCodiciArtForn, R.SelFile, R.UsaPrimoFoglio})
            Assert.Equal(CByte(2), R.DecArrotondamento)
            Assert.Equal(-1D, R.AliquotaIVA)
            ' Carico never sets DecArrotondamento, yet it reads back 3.
            Assert.Equal(CByte(3), Testate.GetItem(Carico.ID).DecArrotondamento)

            R.SelFile = True : R.RigaTestata = False : R.Descrizione = "Listino mensile"
            Testate.UpdItem(R)
            Dim R2 = Testate.GetItem(Listino.ID)
            ' An update can flip boolean fields either way.
            Assert.Equal({True, False}, {R2.SelFile, R2.RigaTestata})
            Assert.Equal("Listino mensile", R2.Descrizione)

            Assert.Equal(ImpExcelTestate.CheckItemResult.OK, Testate.CheckItem(R2))
            R2.IDClusterPrezzi = -1
            ' For ArtForn the price cluster is required.
            Assert.Equal(ImpExcelTestate.CheckItemResult.ClusterPrezziObbligatorio, Testate.CheckItem(R2))
            R2.IDReparto = -1
            ' With both keys at -1 the department is reported, so it is checked before the
            ' cluster.
            Assert.Equal(ImpExcelTestate.CheckItemResult.RepartoCassaObbligatorio, Testate.CheckItem(R2))
            ' A DocMag header passes with neither key set, so these rules depend on the import
            ' kind.
            Assert.Equal(ImpExcelTestate.CheckItemResult.OK, Testate.CheckItem(Carico))

            Testate.DelItem(Carico)
            Assert.Equal(-1, Testate.GetItem(Carico.ID).ID)
            Assert.Equal(Listino.ID, Testate.GetItem(Listino.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub StaleHeaderIsRefused()
        Using Testate As New ImpExcelTestate(_DB.DBParams)
            Dim T = NewTestata(TipoAnag.DocMag, "Prima")
            Testate.AddItem(T)
            Dim Other = Testate.GetItem(T.ID)
            Other.Descrizione = "Seconda"
            Testate.UpdItem(Other)
            ' The second update succeeds, so each UpdItem refreshes the version held by Other. T
            ' still holds the version from its AddItem.
            Testate.UpdItem(Other)
            Assert.Throws(Of SqlException)(Sub() Testate.UpdItem(T))
            Assert.Throws(Of SqlException)(Sub() Testate.DelItem(T))
            Assert.Equal("Seconda", Testate.GetItem(T.ID).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub MapsColumns()
        Dim DT As New DataTable
        ' Columns are added without a type, so NumColonna is held as text in the table.
        For Each C In {"NomeColonna", "CodColonna", "NumColonna", "CodInfoAnagExcel"} : DT.Columns.Add(C) : Next
        DT.Rows.Add("Codice articolo", "A", 1, "CodArt")
        DT.Rows.Add("Prezzo", "C", 3, "Prezzo")
        DT.Rows.Add("Annotazioni", "D", 4, "")
        Using Map As New ImpExcelMapColonne(_DB.DBParams)
            ' AddItems adds one mapping per row under header 71, the row with an empty info code
            ' included, which makes 3. Nothing adds none.
            Map.AddItems(71, DT)
            Map.AddItems(72, Nothing)
            Dim One As New ImpExcelMapColonne.ImpExcelMapColonna
            One.SetDefault()
            One.IDImpExcelTestata = 72 : One.CodColonna = "B" : One.NumColonna = 2 : One.CodInfoAnagExcel = "CodArt"
            Map.AddItem(One)
            ' AddItem fills in the item's TimeStamp.
            Assert.NotNull(One.TimeStamp)
            Assert.Equal(3, Map.Count("IDImpExcelTestata = 71"))

            ' GetItemCode returns the CodColonna mapped to an info code under a header. "Prezzo"
            ' maps to "C".
            Assert.Equal("C", Map.GetItemCode(71, "Prezzo"))
            Assert.Equal("A", Map.GetItemCode(71, "CodArt"))
            Assert.Equal(String.Empty, Map.GetItemCode(71, "Descrizione"))
            ' An empty info code gives String.Empty, even though the "Annotazioni" row is stored
            ' with an empty info code.
            Assert.Equal(String.Empty, Map.GetItemCode(71, ""))

            ' Clear removes only the mappings of the header given; header 72 keeps its one.
            Map.Clear(71)
            Assert.Equal(0, Map.Count("IDImpExcelTestata = 71"))
            Assert.Equal(1, Map.Count("IDImpExcelTestata = 72"))
            Assert.Equal("B", Map.GetItemCode(72, "CodArt"))
            Assert.Equal(String.Empty, Map.GetItemCode(71, "Prezzo"))
        End Using
    End Sub

    <Fact>
    Public Sub ListsAnagInfo()
        For Each I In {(TipoAnag.ArtForn, "CodArt"), (TipoAnag.ArtForn, "Prezzo"), (TipoAnag.DocMag, "Qta")}
            ' Rows are written with plain SQL and TipoAnag is converted to Short. The filters
            ' below show that ArtForn is stored as 1 and DocMag as 2.
            _DB.Exec("INSERT INTO ImpExcelAnagInfo (CodTipo, CodInfoAnagExcel, Descrizione) VALUES (@P0, @P1, @P2)", CShort(I.Item1), I.Item2, "Campo " & I.Item2)
        Next
        Using Info As New ImpExcelAnagInfo(_DB.DBParams)
            Dim DT = Info.ItemList({"CodInfoAnagExcel", "Descrizione"}, "CodTipo = 1", "CodInfoAnagExcel DESC")
            Assert.Equal({"Prezzo", "CodArt"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("CodInfoAnagExcel").ToString))
            ' Count without a filter counts all three rows.
            Assert.Equal(3, Info.Count())
            Assert.Equal(1, Info.Count("CodTipo = 2"))
        End Using
    End Sub

End Class
