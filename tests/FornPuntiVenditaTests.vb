Imports System.Data.SqlClient

''' <summary>FornPuntiVendita (a supplier's settings for one store) and GruppiArticoli.</summary>
Public Class FornPuntiVenditaTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' CodIDMercato is "M", then the store key, then a trailing space, so IDPV 1 gives "M1 ".
    ''' GetItem keeps that space, while GetItemCodIDMercato returns "M1".
    ''' </summary>
    Private Shared Function NewLink(IDFornitore As Integer, IDPV As Integer, Pwd As String) As FornPuntiVendita.FornPuntoVendita
        Dim L As New FornPuntiVendita.FornPuntoVendita
        L.SetDefault()
        L.IDFornitore = IDFornitore : L.IDPV = IDPV
        L.CodIDMercato = "M" & IDPV & " "
        ' GiorniConsegna is combined with Or, and the combined value must come back as one value.
        L.GiorniConsegna = FornPuntiVendita.GiorniConsegna.Lunedi Or FornPuntiVendita.GiorniConsegna.Giovedi
        L.DocAcqScontoPerc = 2.5D : L.DocAcqSpeseTrasportoVal = 12.75D : L.FLOrdinePezzi = True
        L.CodTipoTrasmOrdine = FornPuntiVendita.TipoTrasmOrdine.FTP
        L.Ordini_FTPServerAddress = "ftp.example.org" : L.Ordini_FTPUserName = "ordini"
        L.Ordini_FTPUserPwd = Pwd : L.Ordini_FTPNumRetry = 5 : L.Ordini_FTPTimeOut = 90 : L.Ordini_FTPPassive = False
        Return L
    End Function

    ''' <summary>
    ''' Reads the password column straight from the table, past the class, so that the stored value
    ''' can be compared with what GetItem returns.
    ''' </summary>
    Private Function StoredPwd(ID As Long) As String
        Return _DB.Exec("SELECT Ordini_FTPUserPwd FROM Fornitore_PuntoVendita WHERE IDPVForn = @P0", ID).ToString
    End Function

    <Fact>
    Public Sub KeepsSupplierStoreSettings()
        Using Links As New FornPuntiVendita(_DB.DBParams)
            Dim A = NewLink(1, 1, "s3gret!"), B = NewLink(1, 2, "")
            Links.AddItem(A)
            Links.AddItem(B)
            Assert.True(A.ID > 0 AndAlso B.ID > A.ID)

            ' The two-argument GetItem finds the settings by supplier and store; the one-argument
            ' form takes the settings key.
            Dim Read = Links.GetItem(1, 1)
            Assert.Equal(A.ID, Read.ID)
            Assert.Equal({"M1 ", "ftp.example.org", "ordini", "s3gret!"}, {Read.CodIDMercato, Read.Ordini_FTPServerAddress, Read.Ordini_FTPUserName, Read.Ordini_FTPUserPwd})
            Assert.Equal(FornPuntiVendita.GiorniConsegna.Lunedi Or FornPuntiVendita.GiorniConsegna.Giovedi, Read.GiorniConsegna)
            Assert.Equal({2.5D, 12.75D}, {Read.DocAcqScontoPerc, Read.DocAcqSpeseTrasportoVal})
            Assert.Equal(FornPuntiVendita.TipoTrasmOrdine.FTP, Read.CodTipoTrasmOrdine)
            ' Ordini_FTPOverwrite is not set by NewLink, yet it reads back True.
            Assert.True(Read.FLOrdinePezzi AndAlso Not Read.Ordini_FTPPassive AndAlso Read.Ordini_FTPOverwrite)
            ' Retries and timeout come back as Byte and Short, so the expected values carry those
            ' types for Assert.Equal.
            Assert.Equal(CByte(5), Read.Ordini_FTPNumRetry)
            Assert.Equal(90S, Read.Ordini_FTPTimeOut)
            ' The stored column differs from the password given, while GetItem returns the
            ' original. The class therefore transforms the password on write and restores it on
            ' read.
            Assert.NotEqual("s3gret!", StoredPwd(A.ID))
            ' An empty password reads back as an empty string.
            Assert.Equal(String.Empty, Links.GetItem(B.ID).Ordini_FTPUserPwd)

            Assert.Equal(B.ID, Links.GetItemID(1, 2))
            ' For a missing supplier and store pair, GetItemID returns -1L, GetItemCodIDMercato
            ' returns String.Empty and GetItem returns an item with ID -1L.
            Assert.Equal(-1L, Links.GetItemID(2, 1))
            Assert.Equal("M1", Links.GetItemCodIDMercato(1, 1))
            Assert.Equal(String.Empty, Links.GetItemCodIDMercato(2, 1))
            Assert.Equal(-1L, Links.GetItem(2, 1).ID)

            Read.Ordini_FTPUserPwd = "nuova"
            ' An updated password goes through the same transform as on insert.
            Links.UpdItem(Read)
            Assert.Equal("nuova", Links.GetItem(A.ID).Ordini_FTPUserPwd)
            Assert.NotEqual("nuova", StoredPwd(A.ID))
            ' A holds the version from its AddItem, which the update made through Read has moved
            ' on.
            A.CodIDMercato = "stale"
            Assert.Throws(Of SqlException)(Sub() Links.UpdItem(A))
            Assert.Throws(Of SqlException)(Sub() Links.DelItem(A))

            ' Deleting B leaves A, still found by its pair.
            Links.DelItem(B)
            Assert.Equal(-1L, Links.GetItemID(1, 2))
            Assert.Equal(A.ID, Links.GetItemID(1, 1))
        End Using
    End Sub

    <Fact>
    Public Sub DataRowRoundTrip()
        Using Links As New FornPuntiVendita(_DB.DBParams)
            ' The table maps each Codice to a description. Item2DataRow uses it to fill
            ' DescrTipoTrasmOrdine, and for FTP that must be "FTP".
            Dim Tipi As New DataTable
            Tipi.Columns.Add("Codice", GetType(Integer))
            Tipi.Columns.Add("Descrizione", GetType(String))
            Tipi.Rows.Add(0, "Solo export") : Tipi.Rows.Add(1, "Mail") : Tipi.Rows.Add(2, "FTP")
            Dim Item = NewLink(3, 4, "pwd")
            ' The key is set by hand; nothing is written to the database in this test, and the row
            ' must carry the key through.
            Item.ID = 77

            ' ItemListSchema gives an empty table with the list columns, and the row is made from
            ' it.
            Dim Row = Links.ItemListSchema().NewRow()
            FornPuntiVendita.Item2DataRow(Item, Row, Tipi)
            Assert.Equal("FTP", Row("DescrTipoTrasmOrdine").ToString)
            ' DataRow2Item reverses Item2DataRow, so every field checked comes back as set,
            ' including the password as given.
            Dim Back = FornPuntiVendita.DataRow2Item(Row)
            ' IDFornitore and IDPV are converted to Long so they can be compared in one array with
            ' the Long ID.
            Assert.Equal({77L, 3L, 4L}, {Back.ID, CLng(Back.IDFornitore), CLng(Back.IDPV)})
            Assert.Equal({"M4 ", "pwd", "ordini"}, {Back.CodIDMercato, Back.Ordini_FTPUserPwd, Back.Ordini_FTPUserName})
            Assert.Equal(Item.GiorniConsegna, Back.GiorniConsegna)
            Assert.Equal(FornPuntiVendita.TipoTrasmOrdine.FTP, Back.CodTipoTrasmOrdine)
            Assert.Equal({2.5D, 12.75D}, {Back.DocAcqScontoPerc, Back.DocAcqSpeseTrasportoVal})
            Assert.Equal(90S, Back.Ordini_FTPTimeOut)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsArticleGroups()
        Using Gruppi As New GruppiArticoli(_DB.DBParams)
            ' An empty code is not created even when creation is asked for; the result is -1.
            Assert.Equal(-1, Gruppi.GetItemID("", True))
            Assert.Equal(-1, Gruppi.GetItemID("G1", False))
            ' Creating "G1" gives it the description "Gruppo Articoli G1", and asking again
            ' returns the same key.
            Dim ID = Gruppi.GetItemID("G1", True)
            Assert.True(ID > 0)
            Assert.Equal(ID, Gruppi.GetItemID("G1", True))
            Dim G = Gruppi.GetItem(ID)
            Assert.Equal({"G1", "Gruppo Articoli G1"}, {G.Codice, G.Descrizione})

            Dim Altro As New GruppiArticoli.GruppoArticoli
            Altro.SetDefault()
            Altro.Codice = "G1"
            ' Altro is unsaved, has code "G1" and an empty description, yet the result is
            ' CodiceNonUnivoco. Uniqueness is therefore checked before the description.
            Assert.Equal(GruppiArticoli.CheckItemResult.CodiceNonUnivoco, Gruppi.CheckItem(Altro))
            Altro.Codice = "G2"
            Assert.Equal(GruppiArticoli.CheckItemResult.DescrizioneObbligatoria, Gruppi.CheckItem(Altro))
            Altro.Descrizione = "Secondo"
            Assert.Equal(GruppiArticoli.CheckItemResult.OK, Gruppi.CheckItem(Altro))
            Gruppi.AddItem(Altro)
            Assert.Equal(Altro.ID, Gruppi.GetItemID("G2", False))

            G.Descrizione = "Primo"
            Gruppi.UpdItem(G)
            Assert.Equal("Primo", Gruppi.GetItem(ID).Descrizione)
            Assert.Equal(GruppiArticoli.CheckItemResult.OK, Gruppi.CheckItem(G))
            ' Stale is read before Altro is updated. Altro's update succeeds with the version it
            ' got from AddItem, which leaves Stale behind.
            Dim Stale = Gruppi.GetItem(Altro.ID)
            Gruppi.UpdItem(Altro)
            Assert.Throws(Of SqlException)(Sub() Gruppi.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() Gruppi.DelItem(Stale))
            ' The delete made with Altro succeeds, so UpdItem refreshed the version held by Altro.
            Gruppi.DelItem(Altro)
            Assert.Equal(-1, Gruppi.GetItem(Altro.ID).ID)
        End Using
    End Sub

End Class
