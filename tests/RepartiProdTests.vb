Imports System.Data.SqlClient
Imports R = Sydadex.Anag.RepartiProd.CheckItemResult

''' <summary>RepartiProd: production departments of a store.</summary>
Public Class RepartiProdTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved department of the given store, with a description made from its code.
    ''' </summary>
    Private Shared Function NewReparto(IDPV As Integer, Codice As String) As RepartiProd.RepartoProd
        Dim R As New RepartiProd.RepartoProd
        R.SetDefault()
        R.IDPV = IDPV
        R.Codice = Codice
        R.Descrizione = "Laboratorio " & Codice
        Return R
    End Function

    <Fact>
    Public Sub KeepsProductionDepartments()
        Using Rep As New RepartiProd(_DB.DBParams)
            Dim Forno = NewReparto(3, "FOR"), Pasticceria = NewReparto(3, "PAS")
            Rep.AddItem(Forno)
            Rep.AddItem(Pasticceria)
            Assert.True(Forno.ID > 0 AndAlso Pasticceria.ID > Forno.ID)

            Dim Read = Rep.GetItem(Forno.ID)
            Assert.Equal({"FOR", "Laboratorio FOR"}, {Read.Codice, Read.Descrizione})
            Assert.Equal(3, Read.IDPV)

            Dim Stale = Read
            Read.Descrizione = "Forno a legna"
            ' An update can move a department to another store: IDPV 4 is saved along with the new
            ' description.
            Read.IDPV = 4
            Rep.UpdItem(Read)
            Assert.Equal("Forno a legna", Rep.GetItem(Forno.ID).Descrizione)
            Assert.Equal(4, Rep.GetItem(Forno.ID).IDPV)
            ' Once the update through Read has gone through, the update through Stale is refused.
            Assert.Throws(Of SqlException)(Sub() Rep.UpdItem(Stale))

            ' The saved department checked against itself is OK.
            Assert.Equal(R.OK, Rep.CheckItem(Read))
            Read.Descrizione = String.Empty
            Assert.Equal(R.DescrizioneObbligatoria, Rep.CheckItem(Read))

            ' Pasticceria was never updated, so it deletes, while the delete through Stale is
            ' refused.
            Rep.DelItem(Pasticceria)
            Assert.Equal(-1, Rep.GetItem(Pasticceria.ID).ID)
            Assert.Throws(Of SqlException)(Sub() Rep.DelItem(Stale))
        End Using
    End Sub

End Class
