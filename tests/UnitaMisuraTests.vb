''' <summary>
''' UnitaMisura: units of measure are written by another part of the back office, so the
''' test inserts them with a parameterized command and reads them back through the class.
''' </summary>
Public Class UnitaMisuraTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The single test here sees the fixture's database before any unit is inserted.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' FLUMVendPeso is always 1 and the other sale flags 0, so only the given flags vary; the ID is
    ''' read back by code, which must be unique.
    ''' </summary>
    Private Function InsertUnit(Codice As String, Sigla As String, Coef As Decimal, Imballo As Boolean, Predefinito As Boolean) As Integer
        _DB.Exec("INSERT INTO UnitaMisura (Codice, Descrizione, Sigla, SiglaUMRif, CoefConvUMRif, FLImballo, " &
                 "FLUMVendCorpo, FLUMVendPeso, FLUMVendLun, FLUMVendVol, FLDefault) " &
                 "VALUES (@P0, @P1, @P2, @P3, @P4, @P5, 0, 1, 0, 0, @P6)",
                 Codice, "Unita " & Codice, Sigla, "PZ", Coef, Imballo, Predefinito)
        Return CInt(_DB.Exec("SELECT IDUnitaMisura FROM UnitaMisura WHERE Codice = @P0", Codice))
    End Function

    <Fact>
    Public Sub ReadsUnitsOfMeasure()
        Using Unita As New UnitaMisura(_DB.DBParams)
            ' With no units yet, no default exists and -1 comes back.
            Assert.Equal(-1, Unita.GetDefaultItemID())
            Dim Kg = InsertUnit("KG", "kg", 1D, False, True), Crt = InsertUnit("CRT", "O'K", 12.5D, True, False)

            Assert.Equal(Kg, Unita.GetDefaultItemID())
            Assert.Equal(Kg, Unita.GetItemIDBySigla("KG"))
            ' A sigla containing an apostrophe is found like any other.
            Assert.Equal(Crt, Unita.GetItemIDBySigla("O'K"))
            Assert.Equal(-1, Unita.GetItemIDBySigla("LT"))
            ' A Nothing sigla gives -1 rather than an error.
            Assert.Equal(-1, Unita.GetItemIDBySigla(Nothing))

            Dim Read = Unita.GetItem(Crt)
            Assert.Equal({"CRT", "Unita CRT", "O'K", "PZ"}, {Read.Codice, Read.Descrizione, Read.Sigla, Read.SiglaUMRif})
            Assert.Equal(12.5D, Read.CoefConvUMRif)
            Assert.True(Read.Imballo AndAlso Read.UMVendPeso AndAlso Not Read.UMVendCorpo AndAlso Not Read.Predefinito)
            Assert.True(Unita.GetItem(Kg).Predefinito)
            ' An unknown ID gives an item with ID -1 and coefficient 1.
            Assert.Equal({-1D, 1D}, {CDec(Unita.GetItem(-5).ID), Unita.GetItem(-5).CoefConvUMRif})

            Assert.True(Unita.IsImballo(Crt))
            Assert.False(Unita.IsImballo(Kg))
            ' IsImballo is False for an unknown ID as well.
            Assert.False(Unita.IsImballo(-5))
        End Using
    End Sub

End Class
