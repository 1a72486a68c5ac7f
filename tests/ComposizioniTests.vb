Imports System.Data.SqlClient

''' <summary>
''' Composizioni end to end: compositions by code, the look-up that creates a missing
''' one, and the rules of CheckItem.
''' </summary>
Public Class ComposizioniTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Both tests share this database, and their codes (COT, LAN, X1, Y1, NUOVA) are distinct.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewComposizione(Codice As String, Descrizione As String) As Composizioni.Composizione
        Dim C As New Composizioni.Composizione
        C.SetDefault()
        C.Codice = Codice
        C.Descrizione = Descrizione
        Return C
    End Function

    <Fact>
    Public Sub KeepsCompositions()
        Using Composizioni As New Composizioni(_DB.DBParams)
            Dim Cotone = NewComposizione("COT", "Cotone 100%"), Lana = NewComposizione("LAN", "Lana")
            Composizioni.AddItem(Cotone)
            Composizioni.AddItem(Lana)
            Assert.True(Cotone.ID > 0 AndAlso Lana.ID > Cotone.ID)

            Dim Read = Composizioni.GetItem(Cotone.ID)
            Assert.Equal({"COT", "Cotone 100%"}, {Read.Codice, Read.Descrizione})
            ' The code is trimmed before the lookup, so " LAN " finds LAN. With create False, a
            ' missing code gives -1.
            Assert.Equal(Lana.ID, Composizioni.GetItemID(" LAN ", False))
            Assert.Equal(-1, Composizioni.GetItemID("SETA", False))

            Read.Descrizione = "Cotone biologico"
            Composizioni.UpdItem(Read)
            Assert.Equal("Cotone biologico", Composizioni.GetItem(Cotone.ID).Descrizione)
            ' Cotone still carries the row version from AddItem. Once Read has been updated, both
            ' calls with it fail.
            Assert.Throws(Of SqlException)(Sub() Composizioni.UpdItem(Cotone))
            Assert.Throws(Of SqlException)(Sub() Composizioni.DelItem(Cotone))

            ' The trailing blank is ignored, so "LAN " is a duplicate of the stored LAN.
            Assert.Equal(Composizioni.CheckItemResult.CodiceNonUnivoco, Composizioni.CheckItem(NewComposizione("LAN ", "Altra")))
            Assert.Equal(Composizioni.CheckItemResult.OK, Composizioni.CheckItem(Read))

            ' Lana was never updated, so its version is still current and the delete succeeds.
            Composizioni.DelItem(Lana)
            Assert.Equal(-1, Composizioni.GetItem(Lana.ID).ID)
            Assert.Equal(-1, Composizioni.GetItemID("LAN", False))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemAndCheckItemRules()
        Using Composizioni As New Composizioni(_DB.DBParams)
            ' A created composition is described "Composizione " plus the code, and a repeated
            ' lookup returns the same ID.
            Dim X1 = Composizioni.GetItemID("X1", True)
            Assert.True(X1 > 0)
            Assert.Equal("Composizione X1", Composizioni.GetItem(X1).Descrizione)
            Assert.Equal(X1, Composizioni.GetItemID("X1", True))
            ' An empty code gives -1 even with create True.
            Assert.Equal(-1, Composizioni.GetItemID("", True))
            ' The code with a leading blank resolves to the same row on the second call instead of
            ' creating another.
            Dim Y1 = Composizioni.GetItemID(" Y1", True)
            Assert.Equal(Y1, Composizioni.GetItemID(" Y1", True))

            Dim Item = NewComposizione("NUOVA", "")
            ' An empty description on a new, unique code yields DescrizioneObbligatoria.
            Assert.Equal(Composizioni.CheckItemResult.DescrizioneObbligatoria, Composizioni.CheckItem(Item))
        End Using
    End Sub

End Class

''' <summary>
''' CircuitiCashless has only the inherited calls: they must find its table and columns.
''' </summary>
Public Class CircuitiCashlessTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The only data is one circuit inserted with direct SQL.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    <Fact>
    Public Sub InheritedCallsFindTheTable()
        _DB.Exec("INSERT INTO CircuitoCashless (Codice, Descrizione) VALUES (@P0, @P1)", "CIRC-APP", "Pagamento da app")
        Using Circuiti As New CircuitiCashless(_DB.DBParams)
            Dim ID = Circuiti.GetItemID("CIRC-APP")
            Assert.True(ID > 0)
            Assert.Equal("CIRC-APP", Circuiti.GetItemCode(ID))
            ' Nothing for the columns still returns Descrizione. The second argument is a filter
            ' expression built from the ID, which narrows the list to the one circuit.
            Assert.Equal("Pagamento da app", Circuiti.ItemList(Nothing, "IDCircuitoCashless = " & ID).Rows(0)("Descrizione").ToString)
        End Using
    End Sub

End Class
