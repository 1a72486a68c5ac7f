Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>
''' Production: warehouses, operators, bill-of-materials components and the components assigned to a
''' production warehouse with their inventory differences.
''' </summary>
Public Class ProduzioneTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test of the class, so each test uses its own codes.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved production warehouse on SetDefault, for a given store, code and
    ''' description.
    ''' </summary>
    Private Shared Function NewMag(IDPV As Integer, Codice As String, Descrizione As String) As MagazziniProd.MagazzinoProd
        Dim M As New MagazziniProd.MagazzinoProd
        M.SetDefault()
        M.IDPV = IDPV : M.Codice = Codice : M.Descrizione = Descrizione
        Return M
    End Function

    ''' <summary>
    ''' Every operator is made for store 3 and only the code, cost and flag vary. The description is
    ''' "Operatore " plus the code.
    ''' </summary>
    Private Shared Function NewOp(Codice As String, Costo As Decimal, Attivo As Boolean) As OperatoriProd.OperatoreProd
        Dim O As New OperatoriProd.OperatoreProd
        O.SetDefault()
        O.IDPV = 3 : O.Codice = Codice : O.Descrizione = "Operatore " & Codice : O.CostoOrario = Costo : O.Attivo = Attivo
        Return O
    End Function

    ''' <summary>
    ''' Builds an unsaved component with its type and use set. The description is "Componente " plus
    ''' the code.
    ''' </summary>
    Private Shared Function NewComp(Codice As String, Tipo As ComponentiDiBa_Tipo, Uso As ComponentiDiBa_TipoUtilizzo) As ComponentiDiBa.ComponenteDiBa
        Dim C As New ComponentiDiBa.ComponenteDiBa
        C.SetDefault()
        C.Codice = Codice : C.Descrizione = "Componente " & Codice : C.CodTipo = Tipo : C.CodTipoUtilizzo = Uso
        Return C
    End Function

    <Fact>
    Public Sub KeepsProductionWarehouses()
        Using Mags As New MagazziniProd(_DB.DBParams)
            Dim Lab = NewMag(7, "MP-LAB", "Laboratorio"), Forno = NewMag(7, "MP-FORNO", "Forno")
            Mags.AddItem(Lab)
            Mags.AddItem(Forno)
            Assert.True(Lab.ID > 0 AndAlso Forno.ID > Lab.ID)

            Dim Read = Mags.GetItem(Forno.ID)
            ' IDPV is turned into text so it fits in one string array with the code and the
            ' description.
            Assert.Equal({"7", "MP-FORNO", "Forno"}, {Read.IDPV.ToString, Read.Codice, Read.Descrizione})
            ' UpdItem can move a warehouse to another store.
            Read.IDPV = 8 : Read.Descrizione = "Forno nuovo"
            Mags.UpdItem(Read)
            Assert.Equal({"8", "Forno nuovo"}, {Mags.GetItem(Forno.ID).IDPV.ToString, Mags.GetItem(Forno.ID).Descrizione})

            Assert.Equal(MagazziniProd.MagazzinoProd_CheckItemResult.OK, Mags.CheckItem(Read))
            ' A store ID of -1 is refused as IDPVErrato.
            Assert.Equal(MagazziniProd.MagazzinoProd_CheckItemResult.IDPVErrato, Mags.CheckItem(NewMag(-1, "X", "Senza PV")))
            Assert.Equal(MagazziniProd.MagazzinoProd_CheckItemResult.DescrizioneObbligatoria, Mags.CheckItem(NewMag(7, "X", "")))

            ' Deleting Lab leaves Forno in place.
            Mags.DelItem(Lab)
            Assert.Equal(-1, Mags.GetItem(Lab.ID).ID)
            Assert.Equal(Forno.ID, Mags.GetItem(Forno.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsProductionOperators()
        Using Ops As New OperatoriProd(_DB.DBParams)
            Dim Anna = NewOp("OP-ANNA", 12.75D, True), Piero = NewOp("OP-PIERO", 9.5D, False)
            Ops.AddItem(Anna)
            Ops.AddItem(Piero)

            Dim Read = Ops.GetItem(Piero.ID)
            Assert.Equal({"OP-PIERO", "Operatore OP-PIERO"}, {Read.Codice, Read.Descrizione})
            Assert.Equal(9.5D, Read.CostoOrario)
            ' Piero was created inactive and Anna active, and each flag reads back as it was
            ' saved.
            Assert.False(Read.Attivo)
            Assert.True(Ops.GetItem(Anna.ID).Attivo)

            Read.Attivo = True : Read.CostoOrario = 11.25D
            Ops.UpdItem(Read)
            Assert.True(Ops.GetItem(Piero.ID).Attivo)
            Assert.Equal(11.25D, Ops.GetItem(Piero.ID).CostoOrario)

            Assert.Equal(OperatoriProd.OperatoreProd_CheckItemResult.OK, Ops.CheckItem(Read))
            Read.Descrizione = String.Empty
            Assert.Equal(OperatoriProd.OperatoreProd_CheckItemResult.DescrizioneObbligatoria, Ops.CheckItem(Read))
            Read.IDPV = -1
            ' The description is still empty and IDPV is now -1, yet IDPVErrato is returned. The
            ' store check therefore comes before the description check.
            Assert.Equal(OperatoriProd.OperatoreProd_CheckItemResult.IDPVErrato, Ops.CheckItem(Read))

            Ops.DelItem(Anna)
            Assert.Equal(-1, Ops.GetItem(Anna.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsComponentsWithTypeAndUse()
        Using Comps As New ComponentiDiBa(_DB.DBParams)
            Dim Farina = NewComp("CD-FARINA", ComponentiDiBa_Tipo.NonDefinito, ComponentiDiBa_TipoUtilizzo.ComponenteSpec)
            Dim Pane = NewComp("CD-PANE", ComponentiDiBa_Tipo.ProdottoPF, ComponentiDiBa_TipoUtilizzo.NonDefinito)
            ' Only Farina gets a waste percentage; Pane keeps the default.
            Farina.PercScarto = 2.5D
            Comps.AddItem(Farina)
            Comps.AddItem(Pane)

            Dim F = Comps.GetItem(Farina.ID), P = Comps.GetItem(Pane.ID)
            Assert.Equal({"CD-FARINA", "Componente CD-FARINA"}, {F.Codice, F.Descrizione})
            ' Type and use are compared together as tuples, and each component keeps the pair it
            ' was given.
            Assert.Equal((ComponentiDiBa_Tipo.NonDefinito, ComponentiDiBa_TipoUtilizzo.ComponenteSpec), (F.CodTipo, F.CodTipoUtilizzo))
            Assert.Equal((ComponentiDiBa_Tipo.ProdottoPF, ComponentiDiBa_TipoUtilizzo.NonDefinito), (P.CodTipo, P.CodTipoUtilizzo))
            Assert.Equal(2.5D, F.PercScarto)
            ' A newly added component reads back as not used.
            Assert.False(F.Utilizzato)

            ' UpdItem changes both the type and the use.
            P.CodTipo = ComponentiDiBa_Tipo.NonDefinito : P.CodTipoUtilizzo = ComponentiDiBa_TipoUtilizzo.ComponenteSpec
            Comps.UpdItem(P)
            P = Comps.GetItem(Pane.ID)
            Assert.Equal((ComponentiDiBa_Tipo.NonDefinito, ComponentiDiBa_TipoUtilizzo.ComponenteSpec), (P.CodTipo, P.CodTipoUtilizzo))

            Assert.Equal(ComponentiDiBa.ComponentiDiBa_CheckItemResult.OK, Comps.CheckItem(P))
            P.Descrizione = String.Empty
            Assert.Equal(ComponentiDiBa.ComponentiDiBa_CheckItemResult.DescrizioneObbligatoria, Comps.CheckItem(P))

            Comps.DelItem(Farina)
            Assert.Equal(-1, Comps.GetItem(Farina.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub StaleTimeStampsAreRefused()
        ' The same pattern runs for all three classes: update a fresh copy, then the original copy
        ' is stale.
        Using Mags As New MagazziniProd(_DB.DBParams), Ops As New OperatoriProd(_DB.DBParams), Comps As New ComponentiDiBa(_DB.DBParams)
            Dim M = NewMag(1, "ST-MAG", "Prima")
            Mags.AddItem(M)
            Dim M2 = Mags.GetItem(M.ID)
            ' UpdItem with no changes still gives the row a new version, and that is what makes M
            ' stale.
            Mags.UpdItem(M2)
            Assert.Throws(Of SqlException)(Sub() Mags.UpdItem(M))
            Assert.Throws(Of SqlException)(Sub() Mags.DelItem(M))

            Dim O = NewOp("ST-OP", 1D, True)
            Ops.AddItem(O)
            Dim O2 = Ops.GetItem(O.ID)
            Ops.UpdItem(O2)
            Assert.Throws(Of SqlException)(Sub() Ops.UpdItem(O))
            Assert.Throws(Of SqlException)(Sub() Ops.DelItem(O))

            Dim C = NewComp("ST-COMP", ComponentiDiBa_Tipo.ProdottoPF, ComponentiDiBa_TipoUtilizzo.ComponenteSpec)
            Comps.AddItem(C)
            Dim C2 = Comps.GetItem(C.ID)
            Comps.UpdItem(C2)
            Assert.Throws(Of SqlException)(Sub() Comps.UpdItem(C))
            Assert.Throws(Of SqlException)(Sub() Comps.DelItem(C))
            ' C2 holds the version from its own update, so deleting through C2 succeeds.
            Comps.DelItem(C2)
            Assert.Equal(-1, Comps.GetItem(C.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub ListsAssortmentAndSavesInventoryDifferences()
        Dim IDs As New List(Of Integer)
        Using Comps As New ComponentiDiBa(_DB.DBParams)
            ' The components are added in the order B, A, C, so IDs(0) is AS-B, IDs(1) is AS-A and
            ' IDs(2) is AS-C.
            For Each Cod In {"AS-B", "AS-A", "AS-C"}
                Dim C = NewComp(Cod, ComponentiDiBa_Tipo.ProdottoPF, ComponentiDiBa_TipoUtilizzo.ComponenteSpec)
                Comps.AddItem(C)
                IDs.Add(C.ID)
            Next
        End Using
        ' Warehouse 501 gets AS-B and AS-A, and warehouse 502 gets AS-C.
        For Each A In {(501, IDs(0)), (501, IDs(1)), (502, IDs(2))}
            _DB.Exec("INSERT INTO AssortimentoCompMagProd (IDMagProd, IDCompDistintaBase) VALUES (@P0, @P1)", A.Item1, A.Item2)
        Next
        ' Raw queries: the first reads the saved difference for one component, warehouse and day,
        ' and the second counts the rows of one warehouse.
        Const Diff As String = "SELECT QtaDiffInv FROM CompMagProdDiffInv WHERE IDCompDistintaBase = @P0 AND IDMagProd = @P1 AND Data = @P2"
        Const DiffCount As String = "SELECT COUNT(*) FROM CompMagProdDiffInv WHERE IDMagProd = @P0"
        Dim Day As New Date(2024, 3, 31)

        Using Assort As New AssortimentoComponentiMagProd(_DB.DBParams)
            ' ItemList takes the warehouse ID. Its rows are keyed here by component code, and
            ' ToDictionary would throw on a repeated code.
            Dim Rows = Assort.ItemList(501).Rows.Cast(Of DataRow).ToDictionary(Function(R) R("Codice").ToString, Function(R) CInt(R("IDCompDistintaBase")))
            Assert.Equal(2, Rows.Count)
            ' AS-A maps to IDs(1) and AS-B to IDs(0), matching the order of creation.
            Assert.Equal((IDs(1), IDs(0)), (Rows("AS-A"), Rows("AS-B")))
            Assert.Equal(IDs(2), CInt(Assort.ItemList(502).Rows.Cast(Of DataRow).Single()("IDCompDistintaBase")))
            ' An unknown warehouse gives an empty table, not an error.
            Assert.Equal(0, Assort.ItemList(999).Rows.Count)

            ' SaveDiffInv takes the component, the warehouse, a further number passed here as 4,
            ' the day and the quantity.
            Assort.SaveDiffInv(IDs(0), 501, 4, Day, 3.5D)
            Assert.Equal(3.5D, CDec(_DB.Exec(Diff, IDs(0), 501, Day)))
            ' Saving again for the same component, warehouse and day replaces the quantity: 3.5
            ' becomes -1.25 and the row count stays at 1.
            Assort.SaveDiffInv(IDs(0), 501, 4, Day, -1.25D)
            Assert.Equal(-1.25D, CDec(_DB.Exec(Diff, IDs(0), 501, Day)))
            Assert.Equal(1, CInt(_DB.Exec(DiffCount, 501)))

            ' A zero difference with no earlier row writes nothing, so warehouse 502 counts 0
            ' rows.
            Assort.SaveDiffInv(IDs(2), 502, 4, Day, 0D)
            Assert.Equal(0, CInt(_DB.Exec(DiffCount, 502)))
        End Using
    End Sub

End Class
