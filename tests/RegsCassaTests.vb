Imports System.Data.SqlClient

''' <summary>The cash registers of each store: a code is unique within its store only.</summary>
Public Class RegsCassaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The fixture is shared by both tests, so the store codes E-PV1, E-PV2 and E-PV3 are kept
    ''' distinct.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Inserts a bare store row with plain SQL and reads its ID back by code, so each code may be
    ''' added only once. The cluster is -1 when none is given.
    ''' </summary>
    Private Function AddStore(Codice As String, Optional IDClusterPrezzi As Integer = -1) As Integer
        _DB.Exec("INSERT INTO PuntoVendita (Codice, IDClusterPrezzi) VALUES (@P0, @P1)", Codice, IDClusterPrezzi)
        Return CInt(_DB.Exec("SELECT IDPV FROM PuntoVendita WHERE Codice = @P0", Codice))
    End Function

    Private Shared Function NewReg(IDPV As Integer, Codice As String, Descrizione As String) As RegsCassa.RegCassa
        Dim R As New RegsCassa.RegCassa
        R.SetDefault()
        R.IDPV = IDPV : R.Codice = Codice : R.Descrizione = Descrizione
        Return R
    End Function

    <Fact>
    Public Sub KeepsRegisters()
        Dim PV1 = AddStore("E-PV1", 7), PV2 = AddStore("E-PV2", 8)
        Using Regs As New RegsCassa(_DB.DBParams)
            ' Both registers use code 01 but belong to different stores, which is allowed.
            Dim Banco = NewReg(PV1, "01", "Cassa banco"), Altra = NewReg(PV2, "01", "Cassa")
            Banco.CodModelloPrinter = RegsCassa.ModelloPrinter.CustomTike
            Banco.CodSottoModelloPrinter = 2 : Banco.FP_BaudRate = 9600 : Banco.FP_DataBits = 8
            Banco.FP_NumTransOnStart = True : Banco.TPTouch_RemoteCmdPort = 9100
            Regs.AddItem(Banco)
            Regs.AddItem(Altra)

            Dim Read = Regs.GetItem(Banco.ID)
            Assert.Equal({"01", "Cassa banco"}, {Read.Codice, Read.Descrizione})
            Assert.Equal(RegsCassa.ModelloPrinter.CustomTike, Read.CodModelloPrinter)
            ' IDClusterPrezzi is never set on the register, yet it reads back as 7, the cluster of
            ' its store. The printer sub-model and data bits go through CInt so they compare as
            ' Integers.
            Assert.Equal({2, 9600, 8, 9100, 7}, {CInt(Read.CodSottoModelloPrinter), Read.FP_BaudRate, CInt(Read.FP_DataBits), Read.TPTouch_RemoteCmdPort, Read.IDClusterPrezzi})
            Assert.True(Read.FP_NumTransOnStart)

            ' A register is looked up by its code together with either the store ID or the store
            ' code.
            Assert.Equal(Altra.ID, Regs.GetItemID("01", PV2))
            Assert.Equal(Banco.ID, Regs.GetItemID("01", "E-PV1"))
            Assert.Equal(Altra.ID, Regs.GetItem("01", "E-PV2").ID)

            Read.Descrizione = "Cassa 1"
            Regs.UpdItem(Read)
            Assert.Equal("Cassa 1", Regs.GetItem(Banco.ID).Descrizione)

            ' The same code in the same store gives CodiceNonUnivoco. In a store ID with no
            ' registers the same code is OK, and so is the saved register checked against itself.
            Assert.Equal(RegsCassa.CheckItemResult.CodiceNonUnivoco, Regs.CheckItem(NewReg(PV1, "01", "Doppia")))
            Assert.Equal(RegsCassa.CheckItemResult.OK, Regs.CheckItem(NewReg(PV1 + 100, "01", "Altro negozio")))
            Assert.Equal(RegsCassa.CheckItemResult.OK, Regs.CheckItem(Read))
            Assert.Equal(RegsCassa.CheckItemResult.CodiceObbligatorio, Regs.CheckItem(NewReg(PV1, "", "X")))
            Read.Descrizione = ""
            Assert.Equal(RegsCassa.CheckItemResult.DescrizioneObbligatoria, Regs.CheckItem(Read))

            ' Altra was never updated, so its insert stamp is current and the delete goes through.
            Regs.DelItem(Altra)
            Assert.Equal(-1, Regs.GetItem(Altra.ID).ID)
            Assert.Equal(-1, Regs.GetItemID("01", PV2))
        End Using
    End Sub

    <Fact>
    Public Sub LookupsMakeItemAndStaleTimeStamp()
        Dim PV = AddStore("E-PV3")
        Using Regs As New RegsCassa(_DB.DBParams)
            ' A missing register gives -1 whether the store is named by ID or by an unknown code,
            ' and GetItem by codes returns ID -1.
            Assert.Equal(-1, Regs.GetItemID("09", PV))
            Assert.Equal(-1, Regs.GetItemID("09", "E-NOPV"))
            Assert.Equal(-1, Regs.GetItem("09", "E-PV3").ID)

            ' With True, a missing register is created with "Cassa " plus the code and DitronZip
            ' as its printer model. A second call returns the same ID.
            Dim ID = Regs.GetItemID("05", PV, True)
            Dim Made = Regs.GetItem(ID)
            Assert.Equal({"05", "Cassa 05"}, {Made.Codice, Made.Descrizione})
            Assert.Equal(PV, Made.IDPV)
            Assert.Equal(RegsCassa.ModelloPrinter.DitronZip, Made.CodModelloPrinter)
            Assert.Equal(ID, Regs.GetItemID("05", PV, True))
            Assert.Equal(PV, Regs.GetItem(Regs.GetItemID("06", "E-PV3", True)).IDPV)

            ' A code containing a single quote is stored and found again. The padded copy still
            ' reports a duplicate, so trailing blanks do not make a code different.
            Dim Quoted = Regs.GetItemID("O'1", PV, True)
            Assert.Equal(Quoted, Regs.GetItemID("O'1", PV))
            Assert.Equal(RegsCassa.CheckItemResult.CodiceNonUnivoco, Regs.CheckItem(NewReg(PV, "O'1 ", "Doppia")))

            Dim Other = Regs.GetItem(ID)
            Other.Descrizione = "Seconda"
            Regs.UpdItem(Other)
            Made.Descrizione = "Terza"
            ' Made was read before Other was saved, so its stamp is old. Both calls throw, and the
            ' description stays "Seconda".
            Assert.Throws(Of SqlException)(Sub() Regs.UpdItem(Made))
            Assert.Throws(Of SqlException)(Sub() Regs.DelItem(Made))
            Assert.Equal("Seconda", Regs.GetItem(ID).Descrizione)
        End Using
    End Sub

End Class
