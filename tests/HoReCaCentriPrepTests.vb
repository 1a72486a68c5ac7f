Imports System.Data.SqlClient

''' <summary>
''' HoReCaCentriPrep end to end: preparation centres per store, the look-up that creates
''' a missing one, and the rules of CheckItem.
''' </summary>
Public Class HoReCaCentriPrepTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewCentro(IDPV As Integer, Codice As String, Descrizione As String) As HoReCaCentriPrep.HoReCaCentroPrep
        Dim C As New HoReCaCentriPrep.HoReCaCentroPrep
        C.SetDefault()
        C.IDPV = IDPV
        C.Codice = Codice
        C.Descrizione = Descrizione
        Return C
    End Function

    <Fact>
    Public Sub KeepsPreparationCentres()
        Using Centri As New HoReCaCentriPrep(_DB.DBParams)
            Dim Forno = NewCentro(1, "FORNO", "Forno"), Griglia = NewCentro(1, "GRILL", "Griglia")
            Centri.AddItem(Forno)
            Centri.AddItem(Griglia)
            ' The same code on another store is accepted, so codes are unique only within a store.
            Centri.AddItem(NewCentro(2, "FORNO", "Forno PV2"))
            Assert.True(Forno.ID > 0 AndAlso Griglia.ID > Forno.ID)

            Dim Read = Centri.GetItem(Griglia.ID)
            Assert.Equal({"1", "GRILL", "Griglia"}, {Read.IDPV.ToString, Read.Codice, Read.Descrizione})
            ' GetItemID takes the store and the code; on store 3 nothing is found, giving -1.
            Assert.Equal(Forno.ID, Centri.GetItemID(1, "FORNO"))
            Assert.Equal(-1, Centri.GetItemID(3, "FORNO"))

            ' ItemList takes the columns, a filter and a sort order. The result holds only those
            ' rows, in that order, with the ID column as its primary key.
            Dim DT = Centri.ItemList({"IDHoReCaCentroPrep", "Codice"}, "IDPV = 1", "Codice DESC")
            Assert.Equal({"GRILL", "FORNO"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString))
            Assert.Equal("IDHoReCaCentroPrep", DT.PrimaryKey.Single.ColumnName)

            Read.Descrizione = "Griglia a carbone"
            Centri.UpdItem(Read)
            Assert.Equal("Griglia a carbone", Centri.GetItem(Griglia.ID).Descrizione)
            ' Griglia still holds the version from AddItem, which the update made through Read has
            ' moved on.
            Assert.Throws(Of SqlException)(Sub() Centri.UpdItem(Griglia))
            Assert.Throws(Of SqlException)(Sub() Centri.DelItem(Griglia))

            ' "FORNO " with a trailing space still clashes with "FORNO" on store 1.
            Assert.Equal(HoReCaCentriPrep.CheckItemResult.CodiceNonUnivoco, Centri.CheckItem(NewCentro(1, "FORNO ", "Altro")))
            Assert.Equal(HoReCaCentriPrep.CheckItemResult.OK, Centri.CheckItem(NewCentro(3, "FORNO", "Altro")))
            Assert.Equal(HoReCaCentriPrep.CheckItemResult.OK, Centri.CheckItem(Read))

            Centri.DelItem(Read)
            Assert.Equal(-1, Centri.GetItem(Griglia.ID).ID)
            Assert.Equal(-1, Centri.GetItemID(1, "GRILL"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemAndCheckItemRules()
        Using Centri As New HoReCaCentriPrep(_DB.DBParams)
            Assert.Equal(-1, Centri.GetItemID(10, "3"))
            ' The third argument is the description for a new centre. Nothing gives "Centro
            ' Preparazione " followed by the code, and when the centre already exists the
            ' description given is ignored.
            Dim Tre = Centri.GetItemID(10, "3", Nothing, True)
            Assert.Equal("Centro Preparazione 3", Centri.GetItem(Tre).Descrizione)
            Assert.Equal(Tre, Centri.GetItemID(10, "3", "Ignorata", True))
            ' A description given for a new centre is stored trimmed.
            Assert.Equal("Pasticceria", Centri.GetItem(Centri.GetItemID(10, "PAST", " Pasticceria ", True)).Descrizione)
            ' An empty code is never created, so the result is -1.
            Assert.Equal(-1, Centri.GetItemID(10, "", "Vuoto", True))
            ' Store 10 ends up with only "3" and "PAST", so the repeated and empty-code calls
            ' created nothing.
            Assert.Equal(2, Centri.ItemList(Nothing, "IDPV = 10").Rows.Count)

            Dim Item = NewCentro(10, "", "")
            ' An empty code gives CodiceObbligatorio. With a code present, an empty description
            ' gives DescrizioneObbligatoria.
            Assert.Equal(HoReCaCentriPrep.CheckItemResult.CodiceObbligatorio, Centri.CheckItem(Item))
            Item.Codice = "NUOVO"
            Assert.Equal(HoReCaCentriPrep.CheckItemResult.DescrizioneObbligatoria, Centri.CheckItem(Item))
        End Using
    End Sub

End Class
