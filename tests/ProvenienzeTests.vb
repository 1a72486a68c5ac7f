Imports System.Data.SqlClient

''' <summary>
''' Provenienze end to end: origins by code, the look-up that creates a missing one, and
''' the rules of CheckItem.
''' </summary>
Public Class ProvenienzeTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test of the class, so each test uses its own origin codes.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved origin on SetDefault, with only the code and the description set.
    ''' </summary>
    Private Shared Function NewProvenienza(Codice As String, Descrizione As String) As Provenienze.Provenienza
        Dim P As New Provenienze.Provenienza
        P.SetDefault()
        P.Codice = Codice
        P.Descrizione = Descrizione
        Return P
    End Function

    <Fact>
    Public Sub KeepsOrigins()
        Using Provenienze As New Provenienze(_DB.DBParams)
            Dim Italia = NewProvenienza("IT", "Italia"), Spagna = NewProvenienza("ES", "Spagna")
            Provenienze.AddItem(Italia)
            Provenienze.AddItem(Spagna)
            Assert.True(Italia.ID > 0 AndAlso Spagna.ID > Italia.ID)

            Dim Read = Provenienze.GetItem(Italia.ID)
            Assert.Equal({"IT", "Italia"}, {Read.Codice, Read.Descrizione})
            ' GetItemID trims the code, so " ES " finds ES.
            Assert.Equal(Spagna.ID, Provenienze.GetItemID(" ES "))
            Assert.Equal(-1, Provenienze.GetItemID("FR"))

            ' The third argument orders the rows by Codice, so ES comes before IT. The table is
            ' keyed on IDProvenienza.
            Dim DT = Provenienze.ItemList({"IDProvenienza", "Codice"}, "Codice IN ('IT','ES')", "Codice")
            Assert.Equal({"ES", "IT"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString))
            Assert.Equal("IDProvenienza", DT.PrimaryKey.Single.ColumnName)

            Read.Descrizione = "Italia (UE)"
            Provenienze.UpdItem(Read)
            Assert.Equal("Italia (UE)", Provenienze.GetItem(Italia.ID).Descrizione)
            ' Italia still holds the version from AddItem. After Read's update, both the update
            ' and the delete fail.
            Assert.Throws(Of SqlException)(Sub() Provenienze.UpdItem(Italia))
            Assert.Throws(Of SqlException)(Sub() Provenienze.DelItem(Italia))

            ' "ES " is trimmed and clashes with ES. Read passes because its own code is not a
            ' clash.
            Assert.Equal(Provenienze.CheckItemResult.CodiceNonUnivoco, Provenienze.CheckItem(NewProvenienza("ES ", "Altra")))
            Assert.Equal(Provenienze.CheckItemResult.OK, Provenienze.CheckItem(Read))

            Provenienze.DelItem(Spagna)
            Assert.Equal(-1, Provenienze.GetItem(Spagna.ID).ID)
            ' After the delete, both the ID look-up and the code look-up give -1.
            Assert.Equal(-1, Provenienze.GetItemID("ES"))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemAndCheckItemRules()
        Using Provenienze As New Provenienze(_DB.DBParams)
            ' With True the missing GR is made, with the description "Provenienza GR". The next
            ' call returns the same ID.
            Dim Grecia = Provenienze.GetItemID("GR", True)
            Assert.True(Grecia > 0)
            Assert.Equal("Provenienza GR", Provenienze.GetItem(Grecia).Descrizione)
            Assert.Equal(Grecia, Provenienze.GetItemID("GR", True))
            ' An empty code makes nothing and gives -1, even with True.
            Assert.Equal(-1, Provenienze.GetItemID("", True))

            Dim NoCode = NewProvenienza("", "Senza codice")
            ' AddItem accepts an empty code.
            Provenienze.AddItem(NoCode)
            Dim Item = NewProvenienza("", "Altra")
            ' A second empty code still passes CheckItem. When the code is empty, it is neither
            ' required nor checked for clashes.
            Assert.Equal(Provenienze.CheckItemResult.OK, Provenienze.CheckItem(Item))
            Item.Descrizione = ""
            Assert.Equal(Provenienze.CheckItemResult.DescrizioneObbligatoria, Provenienze.CheckItem(Item))
        End Using
    End Sub

End Class
