Imports System.Data.SqlClient
Imports System.Globalization
Imports Natura = Sydadex.Base.Enumerati.AliquoteIVA_FatturaPA_Natura
Imports R = Sydadex.Anag.AliquoteIVA.CheckItemResult

''' <summary>AliquoteIVA: VAT rates, their lookups by rate, code and nature, the default rate.</summary>
Public Class AliquoteIVATests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Shared by every test in this class, so the codes (J, M75, D) and rates (7.5, 4.5) are chosen
    ''' so that they don't meet rows from the other tests.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewAliquota(Codice As String, Aliquota As Decimal) As AliquoteIVA.AliquotaIVA
        Dim A As New AliquoteIVA.AliquotaIVA
        A.SetDefault()
        A.Codice = Codice
        A.Descrizione = "IVA " & Codice
        A.Aliquota = Aliquota
        Return A
    End Function

    <Fact>
    Public Sub KeepsVatRates()
        Using IVA As New AliquoteIVA(_DB.DBParams)
            ' Two rows share the 22 rate, so the checks below can confirm that GetAliquote lists
            ' it once and that GetItemCode(22) answers J22.
            Dim A22 = NewAliquota("J22", 22D), A10 = NewAliquota("J10", 10D), B22 = NewAliquota("J22B", 22D)
            Dim Es = NewAliquota("JN4", 0D)
            Es.FatturaPA_CodNatura = Natura.N4
            Es.FatturaPA_RifNormativo = "Art. 10"
            Es.Nota = "esente"
            IVA.AddItem(A22) : IVA.AddItem(A10) : IVA.AddItem(B22) : IVA.AddItem(Es)
            A22 = IVA.GetItem(A22.ID)
            A10 = IVA.GetItem(A10.ID)
            Dim Read = IVA.GetItem(Es.ID)
            Assert.Equal({"JN4", "IVA JN4", "Art. 10", "esente"}, {Read.Codice, Read.Descrizione, Read.FatturaPA_RifNormativo, Read.Nota})
            Assert.Equal(Natura.N4, Read.FatturaPA_CodNatura)
            Assert.Equal(10D, IVA.GetAliquotaByCod("J10"))
            ' An unknown code yields a 0 rate rather than an error.
            Assert.Equal(0D, IVA.GetAliquotaByCod("NONE"))
            Assert.Equal("J22", IVA.GetItemCode(22D))

            Dim Aliquote = IVA.GetAliquote()
            ' GetAliquote is expected to return distinct rates in ascending order.
            Assert.Equal(Aliquote.Distinct.OrderBy(Function(X) X), Aliquote)
            Assert.Single(Aliquote.Where(Function(X) X = 22D))

            Dim Stale = A10
            A10.Aliquota = 12.5D
            IVA.UpdItem(A10)
            Assert.Equal(12.5D, IVA.GetItem(A10.ID).Aliquota)
            ' After A10 is updated, the update through Stale is refused with SqlException, and so
            ' is the delete at the end.
            Assert.Throws(Of SqlException)(Sub() IVA.UpdItem(Stale))

            Assert.Equal(R.CodiceNonUnivoco, IVA.CheckItem(NewAliquota("J22", 5D), False))
            Assert.Equal(R.OK, IVA.CheckItem(A22, True))
            A22.Descrizione = String.Empty
            Assert.Equal(R.DescrizioneObbligatoria, IVA.CheckItem(A22, False))

            IVA.DelItem(A10)
            Assert.Equal(-1, IVA.GetItem(A10.ID).ID)
            Assert.Throws(Of SqlException)(Sub() IVA.DelItem(Stale))
        End Using
    End Sub

    <Fact>
    Public Sub LookupByRateAndNatureCreatesWhenAsked()
        Dim Culture = CultureInfo.CurrentCulture
        ' Italian culture uses a comma as decimal separator, yet the generated code for 4.5 is
        ' expected as 4.5 with a dot, so it must not follow the current culture; Finally restores
        ' the culture for the other tests.
        CultureInfo.CurrentCulture = New CultureInfo("it-IT")
        Try
            Using IVA As New AliquoteIVA(_DB.DBParams)
                Assert.Equal(-1, IVA.GetItemID(7.5D))
                ' Without the third argument a missing rate gives -1; with True the row is
                ' created, its ID is returned, and later lookups find it.
                Dim First = IVA.GetItemID(7.5D, Nothing, True)
                Assert.True(First > 0)
                Assert.Equal(7.5D, IVA.GetItem(First).Aliquota)
                Assert.Equal(First, IVA.GetItemID(7.5D))

                ' A code narrows the lookup: 7.5 with M75 is missing although a 7.5 row exists,
                ' creating it adds a second row, and the lookup by rate alone still gives First.
                Assert.Equal(-1, IVA.GetItemID(7.5D, "M75"))
                Dim WithCode = IVA.GetItemID(7.5D, "M75", True)
                Assert.NotEqual(First, WithCode)
                Assert.Equal("M75", IVA.GetItem(WithCode).Codice)
                Assert.Equal(WithCode, IVA.GetItemID(7.5D, "M75"))
                Assert.Equal(First, IVA.GetItemID(7.5D))

                ' Lookup by nature creates a missing row with no flag, at rate 0 and described as
                ' I.V.A. Esente N2; the second call returns the same ID.
                Dim N2 = IVA.GetItemID(Natura.N2)
                Dim Read = IVA.GetItem(N2)
                Assert.Equal({"I.V.A. Esente N2", "0"}, {Read.Descrizione, Read.Aliquota.ToString("0", CultureInfo.InvariantCulture)})
                Assert.Equal(Natura.N2, Read.FatturaPA_CodNatura)
                Assert.Equal(N2, IVA.GetItemID(Natura.N2))

                Assert.Equal("M75", IVA.GetItemCode(7.5D))
                ' With no 4.5 row, GetItemCode answers 4.5; the Count below shows that the two
                ' calls left exactly one row.
                Dim Code = IVA.GetItemCode(4.5D)
                Assert.Equal("4.5", Code)
                Assert.Equal(Code, IVA.GetItemCode(4.5D))
                Assert.Equal(1, IVA.Count("Aliquota = 4.5"))
            End Using
        Finally
            CultureInfo.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub DefaultRateAndNatureRule()
        Using IVA As New AliquoteIVA(_DB.DBParams)
            Assert.Equal(-1, IVA.GetDefaultItemID())
            Assert.Equal(0D, IVA.GetAliquotaDefault())
            Dim D = NewAliquota("D21", 21D)
            IVA.AddItem(D)
            ' The default flag is set directly in SQL; GetDefaultItemID and GetAliquotaDefault
            ' then read it, having given -1 and 0 while none was set.
            _DB.Exec("UPDATE AliquotaIVA SET FLDefault = 1 WHERE IDAliquotaIVA = @P0", D.ID)
            Assert.Equal(D.ID, IVA.GetDefaultItemID())
            Assert.Equal(21D, IVA.GetAliquotaDefault())

            Dim Zero = NewAliquota("D0", 0D)
            ' A zero rate without a nature fails only when the second argument is True; setting N3
            ' makes it pass.
            Assert.Equal(R.FatturaPA_Natura_Obbligatoria, IVA.CheckItem(Zero, True))
            Assert.Equal(R.OK, IVA.CheckItem(Zero, False))
            Zero.FatturaPA_CodNatura = Natura.N3
            Assert.Equal(R.OK, IVA.CheckItem(Zero, True))
        End Using
    End Sub

End Class
