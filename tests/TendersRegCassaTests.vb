Imports System.Data.SqlClient

''' <summary>The payment types of each store, found by code or by description.</summary>
Public Class TendersRegCassaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The one StandInFixture that xUnit passes in serves every test of this class, so both tests
    ''' share one database; each inserts its own store code (E-TPV1, E-TPV2) to keep its tenders
    ''' apart.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' SetDefault runs first so that every field not set here holds its default before IDPV,
    ''' Codice, Descrizione and IsContanti are assigned; IsContanti is False unless asked for.
    ''' </summary>
    Private Shared Function NewTender(IDPV As Integer, Codice As String, Descrizione As String, Optional Contanti As Boolean = False) As TendersRegCassa.TenderRegCassa
        Dim T As New TendersRegCassa.TenderRegCassa
        T.SetDefault()
        T.IDPV = IDPV : T.Codice = Codice : T.Descrizione = Descrizione : T.IsContanti = Contanti
        Return T
    End Function

    ''' <summary>
    ''' SingleOrDefault gives Nothing once the row is deleted, which the delete check relies on, and
    ''' throws if the filter matches more than one row.
    ''' </summary>
    Private Shared Function Row(Tenders As TendersRegCassa, ID As Integer) As DataRow
        Return Tenders.ItemList(Filter:="IDTenderRegCassa = " & ID).Rows.Cast(Of DataRow).SingleOrDefault
    End Function

    ''' <summary>
    ''' Returns the named columns as strings in the order given, so they compare directly with a
    ''' string array; a missing row makes the indexing fail.
    ''' </summary>
    Private Shared Function Cols(Tenders As TendersRegCassa, ID As Integer, ParamArray Names As String()) As String()
        Dim R = Row(Tenders, ID)
        Return Names.Select(Function(N) R(N).ToString).ToArray
    End Function

    <Fact>
    Public Sub KeepsTenders()
        ' The batch inserts the store with IDClusterPrezzi -1 and reads back its generated IDPV by
        ' code, which is why the code must be unique in the shared database.
        Dim PV = CInt(_DB.Exec("INSERT INTO PuntoVendita (Codice, IDClusterPrezzi) VALUES (@P0, @P1); SELECT IDPV FROM PuntoVendita WHERE Codice = @P0", "E-TPV1", -1))
        Using Tenders As New TendersRegCassa(_DB.DBParams)
            Dim Contanti = NewTender(PV, "01", "CONTANTI", True), Carta = NewTender(PV, "02", "CARTA")
            Carta.Nota = "circuito"
            Tenders.AddItem(Contanti)
            Tenders.AddItem(Carta)
            ' AddItem is expected to fill in each tender's ID, since Row looks the row up by it.
            Assert.True(CBool(Row(Tenders, Contanti.ID)("FLContanti")))
            Assert.False(CBool(Row(Tenders, Carta.ID)("FLContanti")))
            Assert.Equal({"circuito"}, Cols(Tenders, Carta.ID, "Nota"))

            Assert.Equal(Contanti.ID, Tenders.GetItemID("01", PV))
            ' Spaces around the code and the store code are trimmed, and the store can be given by
            ' its code instead of its ID.
            Assert.Equal(Carta.ID, Tenders.GetItemID(" 02 ", " E-TPV1 "))
            ' With a Boolean third argument the first one is a description, matched here
            ' regardless of case ("carta" finds CARTA).
            Assert.Equal(Carta.ID, Tenders.GetItemID("carta", PV, True))
            Assert.Equal(-1, Tenders.GetItemID("02", PV + 100))

            Carta.Descrizione = "BANCOMAT"
            Tenders.UpdItem(Carta)
            Assert.Equal(Carta.ID, Tenders.GetItemID("Bancomat", PV, False))
            Assert.Equal(-1, Tenders.GetItemID("CARTA", PV, False))

            Tenders.DelItem(Contanti)
            Assert.Null(Row(Tenders, Contanti.ID))
            Assert.Equal(-1, Tenders.GetItemID("01", PV))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemAndStaleTimeStamp()
        Dim PV = CInt(_DB.Exec("INSERT INTO PuntoVendita (Codice, IDClusterPrezzi) VALUES (@P0, @P1); SELECT IDPV FROM PuntoVendita WHERE Codice = @P0", "E-TPV2", -1))
        Using Tenders As New TendersRegCassa(_DB.DBParams)
            ' A missing description with True creates the tender: empty code and the description
            ' trimmed and upper-cased, " buoni pasto " becoming "BUONI PASTO".
            Dim ByDescr = Tenders.GetItemID(" buoni pasto ", PV, True)
            Assert.Equal({"", "BUONI PASTO"}, Cols(Tenders, ByDescr, "Codice", "Descrizione"))
            ' Creating by code with no description gives the description "Tender " followed by the
            ' code.
            Dim ByCode = Tenders.GetItemID("07", PV, Nothing, True)
            Assert.Equal({"07", "Tender 07"}, Cols(Tenders, ByCode, "Codice", "Descrizione"))
            Dim ByStore = Tenders.GetItemID("08", "E-TPV2", " satispay ", True)
            Assert.Equal({"08", "SATISPAY", PV.ToString}, Cols(Tenders, ByStore, "Codice", "Descrizione", "IDPV"))
            ' An existing code returns its tender unchanged; the description "ALTRO" is not
            ' applied.
            Assert.Equal(ByCode, Tenders.GetItemID("07", PV, "ALTRO", True))
            Assert.Equal(-1, Tenders.GetItemID("09", PV))
            Assert.Equal(-1, Tenders.GetItemID("ASSEGNI", PV, False))

            Dim T = NewTender(PV, "10", "BUONO")
            Tenders.AddItem(T)
            ' The test expects UpdItem and DelItem on Stale, after T has been updated, to fail
            ' with SqlException and to leave the stored Nota as "prima", as an outdated timestamp
            ' would.
            Dim Stale = T
            T.Nota = "prima"
            Tenders.UpdItem(T)
            Stale.Nota = "seconda"
            Assert.Throws(Of SqlException)(Sub() Tenders.UpdItem(Stale))
            Assert.Throws(Of SqlException)(Sub() Tenders.DelItem(Stale))
            Assert.Equal({"prima"}, Cols(Tenders, T.ID, "Nota"))
        End Using
    End Sub

End Class
