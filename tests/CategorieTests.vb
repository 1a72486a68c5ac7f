Imports System.Data.SqlClient
Imports Stato = Sydadex.Base.Enumerati.Articolo_CodStato
Imports R = Sydadex.Anag.Categorie.CheckItemResult

''' <summary>Categorie: categories, their lookups that create when missing, and the lists by department.</summary>
Public Class CategorieTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The xUnit class fixture gives every test in this class the same database. Each test
    ''' therefore works with its own codes (J-, M-, GAS, L-) and does not depend on rows that
    ''' another test may have added.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved category with SetDefault run first, so fields not set here keep their
    ''' defaults. The description is derived from the code, so "J-FRU" gets "Categoria J-FRU", as
    ''' the read-back assertion expects.
    ''' </summary>
    Private Shared Function NewCategoria(Codice As String) As Categorie.Categoria
        Dim C As New Categorie.Categoria
        C.SetDefault()
        C.Codice = Codice
        C.Descrizione = "Categoria " & Codice
        Return C
    End Function

    <Fact>
    Public Sub KeepsCategories()
        Using Cat As New Categorie(_DB.DBParams)
            Dim Frutta = NewCategoria("J-FRU"), Pane = NewCategoria("J-PAN")
            Frutta.Nota = "fresca"
            Cat.AddItem(Frutta)
            Cat.AddItem(Pane)
            ' AddItem writes the new ID back into the object passed to it. IDs grow with insertion
            ' order, so the second category added gets the larger one.
            Assert.True(Frutta.ID > 0 AndAlso Pane.ID > Frutta.ID)

            Dim Read = Cat.GetItem(Frutta.ID)
            Assert.Equal({"J-FRU", "Categoria J-FRU", "fresca"}, {Read.Codice, Read.Descrizione, Read.Nota})
            Assert.False(Read.IsTabacchi)
            ' Stale must still carry the row version read before the update below. That is why
            ' both the later UpdItem and DelItem with Stale are expected to raise a SqlException,
            ' while the same calls with a fresh read succeed.
            Dim Stale = Read
            Read.Descrizione = "Frutta e verdura"
            Cat.UpdItem(Read)
            Assert.Equal("Frutta e verdura", Cat.GetItem(Frutta.ID).Descrizione)
            Assert.Throws(Of SqlException)(Sub() Cat.UpdItem(Stale))

            ' Uniqueness is checked against other rows only. A new item with the existing code
            ' "J-PAN" gets CodiceNonUnivoco, but the stored row checked against itself gets OK. An
            ' empty code is reported before anything else.
            Assert.Equal(R.CodiceNonUnivoco, Cat.CheckItem(NewCategoria("J-PAN")))
            Assert.Equal(R.CodiceObbligatorio, Cat.CheckItem(NewCategoria(String.Empty)))
            Assert.Equal(R.OK, Cat.CheckItem(Read))
            ' The description is checked once the code passes, so blanking only the description of
            ' a valid item yields DescrizioneObbligatoria.
            Read.Descrizione = String.Empty
            Assert.Equal(R.DescrizioneObbligatoria, Cat.CheckItem(Read))

            Cat.DelItem(Pane)
            ' GetItem does not return Nothing for a missing ID; it returns an item whose ID is -1.
            Assert.Equal(-1, Cat.GetItem(Pane.ID).ID)
            Assert.Throws(Of SqlException)(Sub() Cat.DelItem(Stale))
        End Using
    End Sub

    <Fact>
    Public Sub LookupsCreateWhenMissing()
        Using Cat As New Categorie(_DB.DBParams)
            ' An empty code gives -1 even when creation is requested. A missing code with create
            ' False also gives -1 and inserts nothing.
            Assert.Equal(-1, Cat.GetItemID(String.Empty, True))
            Assert.Equal(-1, Cat.GetItemID("M-A1", False))
            ' With create True, the missing code is inserted with the description "Categoria "
            ' followed by the code.
            Dim A1 = Cat.GetItemID("M-A1", True)
            Assert.Equal("Categoria M-A1", Cat.GetItem(A1).Descrizione)
            ' The code is trimmed before the lookup, so " M-A1 " finds the row just made instead
            ' of adding a second one.
            Assert.Equal(A1, Cat.GetItemID(" M-A1 ", True))
            ' The optional third argument replaces the derived description of a created category.
            Dim B1 = Cat.GetItemID("M-B1", True, "Bevande")
            Assert.Equal({"M-B1", "Bevande"}, {Cat.GetItem(B1).Codice, Cat.GetItem(B1).Descrizione})

            ' The lookup by description follows the same rule: an empty text gives -1. A missing
            ' description creates a category whose code is empty, and the description is trimmed
            ' when compared.
            Assert.Equal(-1, Cat.GetItemID_ByDescr(String.Empty))
            Dim Dolci = Cat.GetItemID_ByDescr("Dolci")
            Assert.Equal(String.Empty, Cat.GetItem(Dolci).Codice)
            Assert.Equal(Dolci, Cat.GetItemID_ByDescr(" Dolci "))
            ' The search matches on description alone, so it also finds a category that was
            ' created by code with an explicit description.
            Assert.Equal(B1, Cat.GetItemID_ByDescr("Bevande"))

            ' The first call creates a category described "Tabacchi" with IsTabacchi set. Later
            ' calls return that same ID.
            Dim Tab = Cat.GetItemID_Tabaccchi()
            Assert.Equal("Tabacchi", Cat.GetItem(Tab).Descrizione)
            Assert.True(Cat.GetItem(Tab).IsTabacchi)
            Assert.Equal(Tab, Cat.GetItemID_Tabaccchi())
        End Using
    End Sub

    ''' <summary>Codes compare as SQL Server compares text: a code stored with a trailing blank is found by the trimmed lookup.</summary>
    <Fact>
    Public Sub CodesCompareIgnoringTrailingBlanks()
        Using Cat As New Categorie(_DB.DBParams)
            ' A repeat of the same lookup returns the row already made, not a new one. The
            ' lowercase, trimmed "gas" with create False still finds it, so case does not matter
            ' either.
            Dim Gas = Cat.GetItemID("GAS ", True)
            Assert.Equal(Gas, Cat.GetItemID("GAS ", True))
            Assert.Equal(Gas, Cat.GetItemID("gas", False))
        End Using
    End Sub

    <Fact>
    Public Sub ListsCategoriesOfADepartment()
        Using Cat As New Categorie(_DB.DBParams)
            ' IDs(i) holds the ID of the i-th code in the array, so IDs(0) is L-ATT and IDs(4) is
            ' L-PV2.
            Dim IDs As New List(Of Integer)
            For Each Cod In {"L-ATT", "L-CES", "L-ATE", "L-ALT", "L-PV2"}
                Dim C = NewCategoria(Cod)
                Cat.AddItem(C)
                IDs.Add(C.ID)
            Next
            ' Each tuple is (category, department, status). In department 50, L-ATT has two active
            ' articles, L-CES a ceased one, L-ATE a waiting one and L-PV2 an active one; L-ALT is
            ' active in 51. Only categories with an active article are expected in the lists, and
            ' L-ATT appears once despite its two articles.
            Dim Arts = {(IDs(0), 50, Stato.Attivo), (IDs(1), 50, Stato.CessataProduzione), (IDs(2), 50, Stato.InAttesa),
                        (IDs(3), 51, Stato.Attivo), (IDs(4), 50, Stato.Attivo), (IDs(0), 50, Stato.Attivo)}
            For i As Integer = 0 To Arts.Length - 1
                ' Article IDs are 100 plus the tuple index, so articles 100 to 105 follow the
                ' tuple order above. The status is cast to Short for the CodStato column.
                _DB.Exec("INSERT INTO Articolo (IDArt, IDCategoria, IDRepartoCassa, CodStato) VALUES (@P0, @P1, @P2, @P3)",
                         100 + i, Arts(i).Item1, Arts(i).Item2, CShort(Arts(i).Item3))
            Next
            ' Stock rows are (article, store, quantity). In store 1 there is positive stock for
            ' 100 (L-ATT, 3) and 101 (L-CES, 9), and zero for 104. In store 2 there is 4.5 for 104
            ' (L-PV2) and zero for 105 (L-ATT).
            For Each G In {(100, 1, 3D), (104, 1, 0D), (104, 2, 4.5D), (101, 1, 9D), (105, 2, 0D)}
                _DB.Exec("INSERT INTO Articolo_PuntoVendita_Contatori (IDArt, IDPV, QtaGiacenza) VALUES (@P0, @P1, @P2)", G.Item1, G.Item2, G.Item3)
            Next
            ' Projects the Codice column in row order, so the assertions also check the sort.
            Dim Codes = Function(DT As DataTable) DT.Rows.Cast(Of DataRow).Select(Function(Row) Row("Codice").ToString).ToArray

            ' The column list and sort text are passed through: "Codice DESC" puts L-PV2 before
            ' L-ATT. When IDCategoria is among the columns it becomes the table's primary key.
            Dim DT50 = Cat.ItemList(50, {"IDCategoria", "Codice"}, "Codice DESC")
            Assert.Equal({"L-PV2", "L-ATT"}, Codes(DT50))
            Assert.Equal("IDCategoria", DT50.PrimaryKey.Single.ColumnName)
            Assert.Equal({"L-ALT"}, Codes(Cat.ItemList(51)))
            ' A department with no matching articles gives an empty table, not Nothing.
            Assert.Empty(Cat.ItemList(52).Rows)

            Assert.Equal({"L-ATT", "L-PV2"}, Codes(Cat.ItemListByDepartmentID(50, Sort:="Codice")))
            ' Store 1 yields only L-ATT: article 101 has stock but is ceased, and 104 has zero
            ' there. In store 2 only 104 has stock, so only L-PV2 appears. Article 103 in
            ' department 51 has no stock row, so that list is empty.
            Assert.Equal({"L-ATT"}, Codes(Cat.ItemListByDepartmentID(50, 1)))
            Assert.Equal({"L-PV2"}, Codes(Cat.ItemListByDepartmentID(50, 2, {"IDCategoria", "Codice"})))
            Assert.Empty(Cat.ItemListByDepartmentID(51, 2).Rows)
        End Using
    End Sub

End Class
