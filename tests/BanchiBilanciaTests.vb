Imports System.Data.SqlClient

''' <summary>
''' BanchiBilancia end to end: scale counters keyed by number, the look-up that creates
''' a missing one, and the rules of CheckItem.
''' </summary>
Public Class BanchiBilanciaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Shared by both tests in this class, which use distinct numbers (1, 200, 2, 7, 8) so their
    ''' rows don't collide.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Numero is a Byte, so 200 is in range, and 0 is the value CheckItem treats as missing.
    ''' </summary>
    Private Shared Function NewBanco(Numero As Byte, Descrizione As String) As BanchiBilancia.BancoBilancia
        Dim B As New BanchiBilancia.BancoBilancia
        B.SetDefault()
        B.Numero = Numero
        B.Descrizione = Descrizione
        Return B
    End Function

    <Fact>
    Public Sub KeepsScaleCounters()
        Using Banchi As New BanchiBilancia(_DB.DBParams)
            Dim Salumi = NewBanco(1, "Salumi"), Pesce = NewBanco(200, "Pesce")
            Salumi.PrefissoEANSingleTicket = "21"
            Salumi.Nota = "vicino all'ingresso"
            Banchi.AddItem(Salumi)
            Banchi.AddItem(Pesce)
            Assert.True(Salumi.ID > 0 AndAlso Pesce.ID > Salumi.ID)

            Dim Read = Banchi.GetItem(Salumi.ID)
            ' Numero is turned to text only so that all four fields compare in one array.
            Assert.Equal({"1", "Salumi", "21", "vicino all'ingresso"}, {Read.Numero.ToString, Read.Descrizione, Read.PrefissoEANSingleTicket, Read.Nota})
            Assert.Equal(Pesce.ID, Banchi.GetItemID(200))
            Assert.Equal(-1, Banchi.GetItemID(3))

            Read.Numero = 2
            Banchi.UpdItem(Read)
            ' The number is the lookup key: after the update the same ID answers to 2, while
            ' Salumi still holds the state from before that update, so its update and delete are
            ' refused.
            Assert.Equal(Salumi.ID, Banchi.GetItemID(2))
            Assert.Throws(Of SqlException)(Sub() Banchi.UpdItem(Salumi))
            Assert.Throws(Of SqlException)(Sub() Banchi.DelItem(Salumi))

            Assert.Equal(BanchiBilancia.CheckItemResult.NumeroNonUnivoco, Banchi.CheckItem(NewBanco(200, "Altro")))
            Assert.Equal(BanchiBilancia.CheckItemResult.OK, Banchi.CheckItem(Read))

            Banchi.DelItem(Pesce)
            Assert.Equal(-1, Banchi.GetItem(Pesce.ID).ID)
            ' After deletion the number no longer resolves.
            Assert.Equal(-1, Banchi.GetItemID(200))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemAndCheckItemRules()
        Using Banchi As New BanchiBilancia(_DB.DBParams)
            ' With True, a missing number creates a counter described as Banco 7; a repeat call
            ' finds it instead of adding another.
            Dim Sette = Banchi.GetItemID(7, True)
            Assert.True(Sette > 0)
            Assert.Equal("Banco 7", Banchi.GetItem(Sette).Descrizione)
            Assert.Equal(Sette, Banchi.GetItemID(7, True))

            Dim Item = NewBanco(0, "")
            ' The number is checked before the description: the item fails on the number first,
            ' then, once it is 8, on the empty description.
            Assert.Equal(BanchiBilancia.CheckItemResult.NumeroObbligatorio, Banchi.CheckItem(Item))
            Item.Numero = 8
            Assert.Equal(BanchiBilancia.CheckItemResult.DescrizioneObbligatoria, Banchi.CheckItem(Item))
        End Using
    End Sub

End Class
