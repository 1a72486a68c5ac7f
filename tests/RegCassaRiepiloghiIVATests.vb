Imports System.Data.SqlClient

''' <summary>The VAT summaries of a register closure, and the electronic drawers of a store.</summary>
Public Class RegCassaRiepiloghiIVATests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture serves both tests. The summaries use closure IDs 10 and 11, and the drawers use
    ''' store IDs 4 and 5.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Derives tax and total from the taxable amount, rounded to cents: 100 at 22% gives 22 and
    ''' 122, and 20 at 5.5% gives 1.10 and 21.10.
    ''' </summary>
    Private Shared Function NewRiep(IDEOD As Long, Aliquota As Decimal, Imponibile As Decimal) As RegCassaRiepiloghiIVA.RegCassaRiepilogoIVA
        Dim R As New RegCassaRiepiloghiIVA.RegCassaRiepilogoIVA
        R.SetDefault()
        R.IDRegCassaEOD = IDEOD : R.Aliquota = Aliquota : R.Imponibile = Imponibile
        R.Imposta = Math.Round(Imponibile * Aliquota / 100, 2) : R.Totale = R.Imponibile + R.Imposta
        Return R
    End Function

    <Fact>
    Public Sub KeepsVATSummaries()
        Using Riep As New RegCassaRiepiloghiIVA(_DB.DBParams)
            ' Three rates sit under closure 10 and one under closure 11 at 22%, so a lookup must
            ' match both the closure and the rate.
            Dim R22 = NewRiep(10, 22D, 100D), R10 = NewRiep(10, 10D, 50D), R55 = NewRiep(10, 5.5D, 20D), Other = NewRiep(11, 22D, 1D)
            Riep.AddItem(R22) : Riep.AddItem(R10) : Riep.AddItem(R55) : Riep.AddItem(Other)
            Dim Ids = {R22.ID, R10.ID, R55.ID, Other.ID}
            Assert.True(Ids.Min > 0 AndAlso Ids.Distinct.Count = 4)

            Dim Read = Riep.GetItem(Ids(0))
            Assert.Equal(10L, Read.IDRegCassaEOD)
            Assert.Equal({22D, 100D, 22D, 122D}, {Read.Aliquota, Read.Imponibile, Read.Imposta, Read.Totale})
            ' A missing ID returns an item whose ID is -1 as a Long.
            Assert.Equal(-1L, Riep.GetItem(-5).ID)

            Assert.Equal(Ids(0), Riep.GetItemID(10, 22D))
            ' 10.0D equals 10D as a Decimal, and 5.5 is matched exactly. A rate with no row, such
            ' as 4%, gives -1.
            Assert.Equal(Ids(1), Riep.GetItemID(10, 10.0D))
            Assert.Equal(Ids(2), Riep.GetItemID(10, 5.5D))
            Assert.Equal(Ids(3), Riep.GetItemID(11, 22D))
            Assert.Equal(-1L, Riep.GetItemID(10, 4D))

            Read.Imponibile = 200D : Read.Imposta = 44D : Read.Totale = 244D
            Riep.UpdItem(Read)
            Assert.Equal(244D, Riep.GetItem(Ids(0)).Totale)
            ' R22 still holds its insert stamp, so the update is refused and the stored taxable
            ' amount stays 200.
            Assert.Throws(Of SqlException)(Sub() Riep.UpdItem(R22))
            Assert.Equal(200D, Riep.GetItem(Ids(0)).Imponibile)

            Riep.SetExportFlag(Ids(0))
            ' Rows.Find needs a primary key on the returned table, so ItemList sets one on the
            ' requested ID column. Only the flagged summary reads True.
            Dim Flags = Riep.ItemList({"IDRegCassaRiepilogoIVA", "FLEsportato"}, "IDRegCassaEOD = 10")
            Assert.True(CBool(Flags.Rows.Find(Ids(0))("FLEsportato")))
            Assert.False(CBool(Flags.Rows.Find(Ids(1))("FLEsportato")))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsElectronicDrawers()
        Using Drawers As New EDrawers(_DB.DBParams)
            ' Built with an initializer and no SetDefault, so the banknote cashbox stays False.
            Dim Banco As New EDrawers.EDrawer With {.IDPV = 4, .Codice = 1, .Descrizione = "Banco",
                .Tipo = Sydadex.Base.Enumerati.EDrawer_Tipo.NonDefinito, .HasCashboxMonete = True}
            Drawers.AddItem(Banco)
            Assert.True(Banco.ID > 0)

            Dim Read = Drawers.GetItem(Banco.ID)
            Assert.Equal({4, 1}, {Read.IDPV, Read.Codice})
            Assert.Equal("Banco", Read.Descrizione)
            Assert.Equal(Sydadex.Base.Enumerati.EDrawer_Tipo.NonDefinito, Read.Tipo)
            Assert.True(Read.HasCashboxMonete)
            Assert.False(Read.HasCashboxBanconote)
            Assert.Equal(-1, Drawers.GetItem(-5).ID)

            ' GetItemID takes the drawer code first and the store second; code 1 exists only in
            ' store 4.
            Assert.Equal(Banco.ID, Drawers.GetItemID(1, 4))
            Assert.Equal(-1, Drawers.GetItemID(1, 5))
            ' With True, a missing drawer is created as "Cassetto 3" of type PC. Asking again
            ' returns the same ID instead of adding a second row.
            Dim MadeID = Drawers.GetItemID(3, 4, True)
            Dim Made = Drawers.GetItem(MadeID)
            Assert.Equal({"Cassetto 3", "PC"}, {Made.Descrizione, Made.Tipo.ToString})
            Assert.Equal(MadeID, Drawers.GetItemID(3, 4, True))

            Read.Descrizione = "Banco 1" : Read.HasCashboxBanconote = True
            Drawers.UpdItem(Read)
            Assert.True(Drawers.GetItem(Banco.ID).HasCashboxBanconote)
            ' Banco kept its insert stamp, so after the update both UpdItem and DelItem on it are
            ' refused.
            Assert.Throws(Of SqlException)(Sub() Drawers.UpdItem(Banco))
            Assert.Throws(Of SqlException)(Sub() Drawers.DelItem(Banco))

            ' Deleting through Read succeeds right after UpdItem(Read), so the update leaves Read
            ' holding the row's new stamp.
            Drawers.DelItem(Read)
            Assert.Equal(-1, Drawers.GetItem(Banco.ID).ID)
            Assert.Equal(-1, Drawers.GetItemID(1, 4))
        End Using
    End Sub

End Class
