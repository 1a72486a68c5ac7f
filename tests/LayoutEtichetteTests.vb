Imports System.Data.SqlClient

''' <summary>
''' LayoutEtichette end to end: label layouts by code and type, the default layout of a
''' type, and the rules of CheckItem.
''' </summary>
Public Class LayoutEtichetteTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test of the class, so each test uses codes of its own.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved layout on SetDefault. The description is always "Layout " plus the code,
    ''' and the file name defaults to empty.
    ''' </summary>
    Private Shared Function NewLayout(Codice As String, Tipo As LayoutEtichette.TipoLayout, Optional FileLayout As String = "") As LayoutEtichette.LayoutEtichetta
        Dim L As New LayoutEtichette.LayoutEtichetta
        L.SetDefault()
        L.Codice = Codice
        L.Tipo = Tipo
        L.Descrizione = "Layout " & Codice
        L.FileLayout = FileLayout
        Return L
    End Function

    <Fact>
    Public Sub KeepsLabelLayouts()
        Using Layouts As New LayoutEtichette(_DB.DBParams)
            Dim Std = NewLayout("STD", LayoutEtichette.TipoLayout.Standard, "std.lbl"), Off = NewLayout("OFF", LayoutEtichette.TipoLayout.Offerta, "off.lbl")
            Layouts.AddItem(Std)
            Layouts.AddItem(Off)
            Assert.True(Std.ID > 0 AndAlso Off.ID > Std.ID)

            Dim Read = Layouts.GetItem(Off.ID)
            Assert.Equal(LayoutEtichette.TipoLayout.Offerta, Read.Tipo)
            Assert.Equal({"OFF", "Layout OFF", "off.lbl"}, {Read.Codice, Read.Descrizione, Read.FileLayout})
            Assert.False(Read.Default)
            ' GetItemID trims the code, so " STD " finds STD.
            Assert.Equal(Std.ID, Layouts.GetItemID(" STD "))
            Assert.Equal(-1, Layouts.GetItemID("NONE"))
            ' The second argument sets the order of the IDs: sorted by Codice, OFF comes before
            ' STD.
            Assert.Equal({Off.ID, Std.ID}, Layouts.GetItemIDs("Codice IN ('STD','OFF')", "Codice"))
            Assert.Empty(Layouts.GetItemIDs("Codice = 'NONE'"))

            Read.Default = True
            Layouts.UpdItem(Read)
            Assert.True(Layouts.GetItem(Off.ID).Default)
            ' Off still holds the row version from AddItem, which is stale after Read's update.
            ' Both the update and the delete are therefore refused with SqlException.
            Assert.Throws(Of SqlException)(Sub() Layouts.UpdItem(Off))
            Assert.Throws(Of SqlException)(Sub() Layouts.DelItem(Off))

            ' Only the listed columns are loaded, and the Default property is held in FLDefault.
            Dim DT = Layouts.ItemList({"IDLayoutEtichetta", "Codice", "FLDefault"}, "FLDefault = 1 AND Codice IN ('STD','OFF')")
            Assert.Equal("OFF", DT.Rows.Cast(Of DataRow).Single()("Codice").ToString)
            ' The table is keyed on the ID column even when the columns are chosen by the caller.
            Assert.Equal("IDLayoutEtichetta", DT.PrimaryKey.Single.ColumnName)

            ' The code is trimmed before the uniqueness check, so "STD " clashes with the saved
            ' STD.
            Assert.Equal(LayoutEtichette.CheckItemResult.CodiceNonUnivoco, Layouts.CheckItem(NewLayout("STD ", LayoutEtichette.TipoLayout.Lotto, "l.lbl")))
            ' An item's own saved code does not count as a clash.
            Assert.Equal(LayoutEtichette.CheckItemResult.OK, Layouts.CheckItem(Read))

            Layouts.DelItem(Std)
            ' After the delete, both the ID look-up and the code look-up give -1.
            Assert.Equal(-1, Layouts.GetItem(Std.ID).ID)
            Assert.Equal(-1, Layouts.GetItemID("STD"))
        End Using
    End Sub

    <Fact>
    Public Sub DefaultLayoutOfAType()
        Using Layouts As New LayoutEtichette(_DB.DBParams)
            Dim Small = NewLayout("E-SMALL", LayoutEtichette.TipoLayout.ElettronicaSmall), Other = NewLayout("E-SMALL2", LayoutEtichette.TipoLayout.ElettronicaSmall)
            Dim Pesce = NewLayout("E-PESCE", LayoutEtichette.TipoLayout.ElettronicaPescheria)
            Small.Default = True
            Pesce.Default = True
            ' Other has the same type as Small and is added first without the default flag. It
            ' must not be returned as the default.
            For Each L In {Other, Small, Pesce}
                Layouts.AddItem(L)
            Next
            Small = Layouts.GetItem(Layouts.GetItemID("E-SMALL"))
            Pesce = Layouts.GetItem(Layouts.GetItemID("E-PESCE"))

            Assert.Equal(Small.ID, Layouts.GetDefaultItemID(LayoutEtichette.TipoLayout.ElettronicaSmall))
            Assert.Equal(-1, Layouts.GetDefaultItemID(LayoutEtichette.TipoLayout.ElettronicaMacelleria))
            ' This overload takes type codes as strings. The test expects Pesce's ID for one list
            ' and -1 for the other.
            Assert.Equal(Pesce.ID, Layouts.GetDefaultItemID({"13", "15"}))
            Assert.Equal(-1, Layouts.GetDefaultItemID({"12", "13"}))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRules()
        Using Layouts As New LayoutEtichette(_DB.DBParams)
            Dim Item = NewLayout("", LayoutEtichette.TipoLayout.Prodotto)
            ' When both the code and the file are missing, the missing code is reported first.
            Assert.Equal(LayoutEtichette.CheckItemResult.CodiceObbligatorio, Layouts.CheckItem(Item))
            Item.Codice = "PROD"
            Assert.Equal(LayoutEtichette.CheckItemResult.FileLayoutObbligatorio, Layouts.CheckItem(Item))
            Item.Tipo = LayoutEtichette.TipoLayout.ElettronicaNormale
            ' The same empty file passes for ElettronicaNormale but not for Prodotto, so whether
            ' the file is required depends on the type.
            Assert.Equal(LayoutEtichette.CheckItemResult.OK, Layouts.CheckItem(Item))
            Item.Descrizione = ""
            ' An empty description is refused once the code and file rules pass.
            Assert.Equal(LayoutEtichette.CheckItemResult.DescrizioneObbligatoria, Layouts.CheckItem(Item))
        End Using
    End Sub

End Class
