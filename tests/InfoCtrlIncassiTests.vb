Imports System.Data.SqlClient

''' <summary>
''' The daily takings check of a register, with its amounts per VAT rate, per cashless circuit and per
''' VAT rate of the invoiced receipts.
''' </summary>
Public Class InfoCtrlIncassiTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved check on top of SetDefault, so every field the test leaves alone keeps its
    ''' default value.
    ''' </summary>
    Private Shared Function NewCtrl(IDPV As Integer, IDRegCassa As Integer, Data As Date, Corrispettivo As Decimal) As InfoCtrlIncassi.InfoCtrlIncasso
        Dim I As New InfoCtrlIncassi.InfoCtrlIncasso
        I.SetDefault()
        I.IDPV = IDPV : I.IDRegCassa = IDRegCassa : I.Data = Data : I.Corrispettivo = Corrispettivo
        Return I
    End Function

    <Fact>
    Public Sub KeepsTakingsChecks()
        Dim Giorno = #2026-04-01#
        Using Ctrl As New InfoCtrlIncassi(_DB.DBParams)
            Dim C1 = NewCtrl(2, 5, Giorno, 1500.25D), C2 = NewCtrl(2, 6, Giorno, 80D)
            C1.SaldoCassaIniziale = 100D : C1.VersamentiBanca = 1200D : C1.UsciteCassa = 50.5D
            C1.InfoVerificate = True : C1.LogModifiche = "creato" : C1.Nota = "  da rivedere  " : C2.LogModifiche = "altra"
            Ctrl.AddItem(C1)
            Ctrl.AddItem(C2)
            ' AddItem writes the new ID back into the item, and the IDs grow in the order the
            ' items are added.
            Assert.True(C1.ID > 0 AndAlso C2.ID > C1.ID)

            Dim Read = Ctrl.GetItem(C1.ID)
            Assert.Equal({2, 5}, {Read.IDPV, Read.IDRegCassa})
            Assert.Equal(Giorno, Read.Data)
            Assert.Equal({1500.25D, 100D, 1200D, 50.5D}, {Read.Corrispettivo, Read.SaldoCassaIniziale, Read.VersamentiBanca, Read.UsciteCassa})
            Assert.True(Read.InfoVerificate)
            ' Nota comes back trimmed: "  da rivedere  " reads back as "da rivedere".
            Assert.Equal({"creato", "da rivedere"}, {Read.LogModifiche, Read.Nota})
            ' A missing ID gives an item whose ID is -1 rather than Nothing.
            Assert.Equal(-1L, Ctrl.GetItem(-5L).ID)

            ' The look-up compares the day only, so 18:30 on the same date still finds C1. The
            ' next day, another store or another register gives -1.
            Assert.Equal(C1.ID, Ctrl.GetItemID(2, 5, Giorno.AddHours(18.5)))
            Assert.Equal(C2.ID, Ctrl.GetItem(2, 6, Giorno).ID)
            Assert.Equal(1500.25D, Ctrl.GetItem(2, 5, Giorno).Corrispettivo)
            Assert.Equal(-1L, Ctrl.GetItemID(2, 5, Giorno.AddDays(1)))
            Assert.Equal(-1L, Ctrl.GetItemID(3, 5, Giorno))
            Assert.Equal(-1L, Ctrl.GetItem(2, 7, Giorno).ID)

            Read.InfoVerificate = False : Read.Corrispettivo = 1490D
            Ctrl.UpdItem(Read)
            Dim Again = Ctrl.GetItem(C1.ID)
            Assert.False(Again.InfoVerificate)
            Assert.Equal(1490D, Again.Corrispettivo)
            ' C1 still holds the row version it got from AddItem. After Read's update that version
            ' is stale, so the update is expected to fail with SqlException.
            Assert.Throws(Of SqlException)(Sub() Ctrl.UpdItem(C1))

            ' The apostrophe in the text is stored and read back unchanged.
            Ctrl.UpdLogModifiche(C1.ID, "it's changed")
            Assert.Equal("it's changed", Ctrl.GetItem(C1.ID).LogModifiche)
            ' Nothing reads back as an empty string, and only the row of the given ID changes, as
            ' C2's log shows.
            Ctrl.UpdLogModifiche(C1.ID, Nothing)
            Assert.Equal("", Ctrl.GetItem(C1.ID).LogModifiche)
            Assert.Equal("altra", Ctrl.GetItem(C2.ID).LogModifiche)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsAmountsPerRateAndCircuit()
        Using Aliquote As New InfoCtrlIncassi_AliquoteIVA(_DB.DBParams)
            ' These rows hang on check ID 1 and are told apart by rate, so 22 and 5.5 are two
            ' separate rows.
            Dim A22 As New InfoCtrlIncassi_AliquoteIVA.InfoCtrlIncasso_AliquoteIVA With {.IDInfoCtrlIncasso = 1, .Aliquota = 22D, .Importo = 80.5D, .Nota = "banco "}
            Dim A55 As New InfoCtrlIncassi_AliquoteIVA.InfoCtrlIncasso_AliquoteIVA With {.IDInfoCtrlIncasso = 1, .Aliquota = 5.5D, .Importo = 10D, .Nota = ""}
            Aliquote.AddItem(A22)
            Aliquote.AddItem(A55)
            ' AddItem fills TimeStamp in the item it is given.
            Assert.NotNull(A22.TimeStamp)
            Dim Read = Aliquote.GetItem(1, 22D)
            Assert.Equal({22D, 80.5D}, {Read.Aliquota, Read.Importo})
            Assert.Equal("banco", Read.Nota)
            Assert.Equal(10D, Aliquote.GetItem(1, 5.5D).Importo)
            ' A rate or a check ID with no row gives an item whose IDInfoCtrlIncasso is -1.
            Assert.Equal(-1L, Aliquote.GetItem(1, 4D).IDInfoCtrlIncasso)
            Assert.Equal(-1L, Aliquote.GetItem(2, 22D).IDInfoCtrlIncasso)
        End Using

        ' Inserts the circuit and reads its generated ID back in the same batch.
        Dim Circuito = CInt(_DB.Exec("INSERT INTO CircuitoCashless (Codice, Descrizione) VALUES (@P0, @P1); SELECT IDCircuitoCashless FROM CircuitoCashless WHERE Codice = @P0", "SAT", "Satispay"))
        Using Circuiti As New InfoCtrlIncassi_CircuitiCashless(_DB.DBParams)
            Dim C As New InfoCtrlIncassi_CircuitiCashless.InfoCtrlIncasso_CircuitiCashless With {.IDInfoCtrlIncasso = 1, .IDCircuitoCassless = Circuito, .Importo = 30.25D, .Nota = "x"}
            Circuiti.AddItem(C)
            Assert.NotNull(C.TimeStamp)
            Dim Read = Circuiti.GetItem(1, Circuito)
            Assert.Equal(30.25D, Read.Importo)
            ' The read fills the circuit description from CircuitoCashless, since the amount row
            ' does not carry it.
            Assert.Equal("Satispay", Read.DescrCircuitoCashless)
            Assert.Equal(-1L, Circuiti.GetItem(1, Circuito + 1).IDInfoCtrlIncasso)
        End Using

        ' The row is written with raw SQL, and the class is only read from here.
        _DB.Exec("INSERT INTO InfoCtrlIncasso_AliquotaIVAFattScontrino (IDInfoCtrlIncasso, Aliquota, Importo) VALUES (@P0, @P1, @P2)", 1L, 22D, 12.2D)
        Using FattScontrino As New InfoCtrlIncassi_AliquotaIVAFattScontrino(_DB.DBParams)
            Dim DT = FattScontrino.ItemList(Filter:="IDInfoCtrlIncasso = 1")
            ' Rows.Find only works on a table with a primary key. ItemList must therefore key its
            ' result on the check ID and the rate, in that order.
            Assert.Equal(12.2D, CDec(DT.Rows.Find({1L, 22D})("Importo")))
        End Using
    End Sub

End Class
