Imports System.Data.SqlClient

''' <summary>
''' HoReCaReparti end to end: departments scoped by store, their look-ups that create
''' missing ones, and the rules of CheckItem.
''' </summary>
Public Class HoReCaRepartiTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewReparto(IDPV As Integer, Codice As String, Descrizione As String) As HoReCaReparti.HoReCaReparto
        Dim R As New HoReCaReparti.HoReCaReparto
        R.SetDefault()
        R.IDPV = IDPV
        ' IDRepartoCassa is set to 5, so the cash-department rule passes unless a test changes it.
        R.IDRepartoCassa = 5
        R.Codice = Codice
        R.Descrizione = Descrizione
        Return R
    End Function

    <Fact>
    Public Sub KeepsDepartments()
        Using Reparti As New HoReCaReparti(_DB.DBParams)
            Dim Bar = NewReparto(1, "BAR", "Bar"), Sala = NewReparto(1, "SALA", "Sala")
            Bar.Tavoli = True
            Bar.TastoCodDimensione = HoReCaReparti.DimensioneTasto.Grande
            Bar.TastoFontSize = 12
            Reparti.AddItem(Bar)
            Reparti.AddItem(Sala)
            Assert.True(Bar.ID > 0 AndAlso Sala.ID > Bar.ID)

            Dim Read = Reparti.GetItem(Bar.ID)
            Assert.Equal({"BAR", "Bar"}, {Read.Codice, Read.Descrizione})
            ' TastoFontFLGrassetto and the background colour checked below are not set by the
            ' test, so they come from defaults.
            Assert.True(Read.Tavoli AndAlso Not Read.Banco AndAlso Read.TastoFontFLGrassetto)
            Assert.Equal(HoReCaReparti.DimensioneTasto.Grande, Read.TastoCodDimensione)
            Assert.Equal(CByte(12), Read.TastoFontSize)
            Assert.Equal(16777215, Read.TastoColoreSfondo)
            Assert.Equal(Bar.ID, Reparti.GetItemID(1, "BAR"))
            Assert.Equal(-1, Reparti.GetItemID(2, "BAR"))

            Read.Descrizione = "Bar e caffetteria"
            Reparti.UpdItem(Read)
            Assert.Equal("Bar e caffetteria", Reparti.GetItem(Bar.ID).Descrizione)
            ' Bar still holds the version from AddItem, which the update made through Read has
            ' moved on.
            Assert.Throws(Of SqlException)(Sub() Reparti.UpdItem(Bar))

            ' Codes are unique within a store: "SALA" clashes on store 1 but passes on store 2.
            Assert.Equal(HoReCaReparti.CheckItemResult.CodiceNonUnivoco, Reparti.CheckItem(NewReparto(1, "SALA", "Altra"), True))
            Assert.Equal(HoReCaReparti.CheckItemResult.OK, Reparti.CheckItem(NewReparto(2, "SALA", "Altra"), True))
            Assert.Equal(HoReCaReparti.CheckItemResult.OK, Reparti.CheckItem(Read, True))

            Reparti.DelItem(Sala)
            Assert.Equal(-1, Reparti.GetItem(Sala.ID).ID)
            Assert.Equal(-1, Reparti.GetItemID(1, "SALA"))
        End Using
    End Sub

    <Fact>
    Public Sub LookupsCreateMissingDepartments()
        Using Reparti As New HoReCaReparti(_DB.DBParams)
            ' Without the last argument the look-up only searches. With True it creates the
            ' department with the code and cash department given, here 7.
            Assert.Equal(-1, Reparti.GetItemID(10, "CUC", 7))
            Dim Cucina = Reparti.GetItemID(10, "CUC", 7, True)
            Assert.True(Cucina > 0)
            Assert.Equal(Cucina, Reparti.GetItemID(10, "CUC", 7, True))
            Assert.Equal({"CUC", "7"}, {Reparti.GetItem(Cucina).Codice, Reparti.GetItem(Cucina).IDRepartoCassa.ToString})

            ' By description: created with no code, found again by the trimmed description.
            Assert.Equal(-1, Reparti.GetItemID(10, "", 8, 1, 2))
            ' The overload by description takes the store, the description, the cash department
            ' and two VAT rate keys. Read back, the fourth argument (1) is IDAliquotaIVAMescita
            ' and the fifth (2) is IDAliquotaIVAVendita.
            Dim Pizzeria = Reparti.GetItemID(10, " Pizzeria", 8, 1, 2)
            Assert.Equal(Pizzeria, Reparti.GetItemID(10, " Pizzeria ", 8, 1, 2))
            Dim Read = Reparti.GetItem(Pizzeria)
            Assert.Equal({"", "Pizzeria", "2", "1"}, {Read.Codice, Read.Descrizione, Read.IDAliquotaIVAVendita.ToString, Read.IDAliquotaIVAMescita.ToString})

            ' Tobacco: any department on that cash department counts; else one "Tabacchi" is made once.
            Assert.Equal(Cucina, Reparti.GetItemID_Tabaccchi(10, 7, 1, 1))
            ' Cash department 7 already holds Cucina, so Cucina is returned. Cash department 9
            ' holds nothing, so a new department is made.
            Dim Tabacchi = Reparti.GetItemID_Tabaccchi(10, 9, 3, 4)
            ' A key above Pizzeria shows that a new row was made.
            Assert.True(Tabacchi > Pizzeria)
            Assert.Equal(Tabacchi, Reparti.GetItemID_Tabaccchi(10, 9, 3, 4))
            Assert.Equal("Tabacchi", Reparti.GetItem(Tabacchi).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRules()
        Using Reparti As New HoReCaReparti(_DB.DBParams)
            Dim NoCode = NewReparto(20, "", "Senza codice")
            Reparti.AddItem(NoCode)
            Dim Item = NewReparto(20, "", "Altro")
            ' NoCode is already saved with an empty code, yet Item with the same empty code
            ' passes. Empty codes do not clash here.
            Assert.Equal(HoReCaReparti.CheckItemResult.OK, Reparti.CheckItem(Item, False))
            Assert.Equal(HoReCaReparti.CheckItemResult.CodiceObbligatorio, Reparti.CheckItem(Item, True))
            Item.Descrizione = ""
            Assert.Equal(HoReCaReparti.CheckItemResult.DescrizioneObbligatoria, Reparti.CheckItem(Item, False))
            Item.IDRepartoCassa = -1
            ' The description is still empty, yet the result names the cash department, so that
            ' rule is checked before the description. In the same way, the store rule below is
            ' checked before both.
            Assert.Equal(HoReCaReparti.CheckItemResult.IDRepartoCassaObbligatorio, Reparti.CheckItem(Item, False))
            Item.IDPV = -1
            Assert.Equal(HoReCaReparti.CheckItemResult.IDPVObbligatorio, Reparti.CheckItem(Item, False))
        End Using
    End Sub

End Class
