Imports System.Data.SqlClient

''' <summary>
''' Produttori end to end, GetItemID with MakeItem, its CheckItem rules and the stale row version
''' check of its procedures.
''' </summary>
Public Class ProduttoriTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test of the class, so each test uses its own producer codes.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved producer on SetDefault, with only the code and the description set.
    ''' </summary>
    Private Shared Function NewProduttore(Codice As String, Descrizione As String) As Produttori.Produttore
        Dim P As New Produttori.Produttore
        P.SetDefault()
        P.Codice = Codice
        P.Descrizione = Descrizione
        Return P
    End Function

    <Fact>
    Public Sub KeepsProducers()
        Using Prod As New Produttori(_DB.DBParams)
            Dim A = NewProduttore("PR-A", "Caseificio Alpino"), B = NewProduttore("PR-B", "Oleificio Sud")
            A.PartitaIVA = "01234567897" : A.Citta = "Sondrio" : A.Referente1_Nominativo = "Luca Neri"
            A.Referente5_IndEMail = "ordini@alpino.example" : A.FLImgToEComm = True : A.Nota = "DOP"
            Prod.AddItem(A)
            Prod.AddItem(B)
            Assert.True(A.ID > 0 AndAlso B.ID > A.ID)

            Dim Read = Prod.GetItem(A.ID)
            Assert.Equal({"PR-A", "Caseificio Alpino", "01234567897", "Sondrio", "Luca Neri", "ordini@alpino.example", "DOP"},
                         {Read.Codice, Read.Descrizione, Read.PartitaIVA, Read.Citta, Read.Referente1_Nominativo, Read.Referente5_IndEMail, Read.Nota})
            Assert.True(Read.FLImgToEComm)
            ' B never set FLImgToEComm, and it reads back False.
            Assert.False(Prod.GetItem(B.ID).FLImgToEComm)

            Read.Descrizione = "Caseificio Alpino Srl"
            Read.FLImgToEComm = False
            Prod.UpdItem(Read)
            Assert.Equal("Caseificio Alpino Srl", Prod.GetItem(A.ID).Descrizione)
            Assert.False(Prod.GetItem(A.ID).FLImgToEComm)

            ' With False, a missing code gives -1 and creates nothing.
            Assert.Equal(B.ID, Prod.GetItemID("PR-B", False))
            Assert.Equal(-1, Prod.GetItemID("PR-Z", False))
            Assert.Equal(Produttori.Produttore_CheckItemResult.CodiceNonUnivoco, Prod.CheckItem(NewProduttore("PR-B", "Altro")))

            ' The delete succeeds through Read, so UpdItem left Read holding the new row version.
            ' B stays untouched.
            Prod.DelItem(Read)
            Assert.Equal(-1, Prod.GetItem(A.ID).ID)
            Assert.Equal(B.ID, Prod.GetItem(B.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemCreatesTheMissingProducerOnce()
        Using Prod As New Produttori(_DB.DBParams)
            ' With True the missing code is created, with the description "Produttore " plus the
            ' code. The apostrophe is kept as it is.
            Dim ID = Prod.GetItemID("MK'1", True)
            Assert.True(ID > 0)
            Dim Made = Prod.GetItem(ID)
            Assert.Equal({"MK'1", "Produttore MK'1"}, {Made.Codice, Made.Descrizione})
            ' A second call finds the created row instead of making another.
            Assert.Equal(ID, Prod.GetItemID("MK'1", True))
            ' The raw filter doubles the apostrophe, and exactly one row matches it.
            Assert.Equal(1, Prod.Count("Codice = 'MK''1'"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRulesAndStaleRowVersion()
        Using Prod As New Produttori(_DB.DBParams)
            Dim A = NewProduttore("CK-A", "Prima")
            ' The check passes both before and after AddItem, so the item's own saved code is not
            ' a clash.
            Assert.Equal(Produttori.Produttore_CheckItemResult.OK, Prod.CheckItem(A))
            Prod.AddItem(A)
            Assert.Equal(Produttori.Produttore_CheckItemResult.OK, Prod.CheckItem(A))
            Assert.Equal(Produttori.Produttore_CheckItemResult.DescrizioneObbligatoria, Prod.CheckItem(NewProduttore("CK-B", String.Empty)))

            Dim Other = Prod.GetItem(A.ID)
            Other.Descrizione = "Seconda"
            Prod.UpdItem(Other)
            A.Descrizione = "Terza"
            ' A still holds the version from AddItem. After Other's update, both the update and
            ' the delete are refused, and the row keeps "Seconda", not "Terza".
            Assert.Throws(Of SqlException)(Sub() Prod.UpdItem(A))
            Assert.Throws(Of SqlException)(Sub() Prod.DelItem(A))
            Assert.Equal("Seconda", Prod.GetItem(A.ID).Descrizione)
        End Using
    End Sub

End Class
