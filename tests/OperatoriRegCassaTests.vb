Imports System.Data.SqlClient
Imports System.IO
Imports Sydadex.Shared

''' <summary>The operators of the registers of a store, whose password is stored encoded and logged as ***.</summary>
<Collection("Log.FilePath")>
Public Class OperatoriRegCassaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture is shared by every test of the class, so each test creates a store with its own
    ''' code.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewOp(IDPV As Integer, Codice As String, Password As String, Descrizione As String) As OperatoriRegCassa.OperatoreRegCassa
        Dim O As New OperatoriRegCassa.OperatoreRegCassa
        O.SetDefault()
        O.IDPV = IDPV : O.Codice = Codice : O.Password = Password : O.Descrizione = Descrizione
        Return O
    End Function

    <Fact>
    Public Sub KeepsOperators()
        ' Creates a store and reads its generated IDPV back in the same batch.
        Dim PV = CInt(_DB.Exec("INSERT INTO PuntoVendita (Codice, IDClusterPrezzi) VALUES (@P0, @P1); SELECT IDPV FROM PuntoVendita WHERE Codice = @P0", "E-OPV1", -1))
        Dim LogFile = Path.GetTempFileName()
        Using Ops As New OperatoriRegCassa(_DB.DBParams)
            Dim Mario = NewOp(PV, "001", "s3greta", "Mario"), Anna = NewOp(PV, "002", "", "Anna")
            Mario.CodAbilitazioni = OperatoriRegCassa.Abilitazioni.Vendita Or OperatoriRegCassa.Abilitazioni.Sconti
            Mario.PrelievoMax = 500.5D : Mario.Nota = "turno mattina"
            Try
                ' Log.FilePath is global. It is set only around the writes and cleared in Finally,
                ' even if a call throws. Tests of the same xUnit collection run one at a time, so
                ' no other test logs into this file meanwhile.
                Log.FilePath = LogFile
                Ops.AddItem(Mario)
                Ops.AddItem(Anna)
                ' Changing the password and calling UpdItem adds a second logged write for Mario,
                ' after the AddItem.
                Mario.Password = "nuova"
                Ops.UpdItem(Mario)
            Finally
                Log.FilePath = Nothing
            End Try

            ' Reading the column with raw SQL bypasses the class, so this is the stored form and
            ' not the plain text.
            Dim Stored = _DB.Exec("SELECT Password FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @P0", Mario.ID).ToString
            Assert.NotEqual("nuova", Stored)
            Dim Lines = File.ReadAllLines(LogFile).Where(Function(L) L.Contains("OperatoriRegCassa")).ToArray
            ' Exactly two lines name Mario with the masked password: one from AddItem and one from
            ' UpdItem.
            Assert.Equal(2, Lines.Count(Function(L) L.Contains("@Password='***'") AndAlso L.Contains("'Mario'")))
            ' Neither the stored form nor the plain new password appears in any logged line.
            Assert.DoesNotContain(Lines, Function(L) L.Contains(Stored) OrElse L.Contains("nuova"))

            Dim Read = Ops.GetItem(Mario.ID)
            ' GetItem turns the stored form back into "nuova".
            Assert.Equal({"001", "nuova", "Mario", "turno mattina"}, {Read.Codice, Read.Password, Read.Descrizione, Read.Nota})
            Assert.Equal(Mario.CodAbilitazioni, Read.CodAbilitazioni)
            Assert.Equal(500.5D, Read.PrelievoMax)
            ' The test never set FLAbilitato, yet it reads back True.
            Assert.True(Read.FLAbilitato)

            Assert.Equal(Anna.ID, Ops.GetItemID("002", PV))
            ' The operator can be looked up by store ID or by store code.
            Assert.Equal(Mario.ID, Ops.GetItemID("001", "E-OPV1"))
            ' The three-argument GetItem matches only the current password, so the old one gives
            ' -1.
            Assert.Equal(Mario.ID, Ops.GetItem("001", "E-OPV1", "nuova").ID)
            Assert.Equal(-1, Ops.GetItem("001", "E-OPV1", "s3greta").ID)
            Assert.Equal(-1, Ops.GetItemID("001", PV + 100))

            ' Codes must be unique within a store only, so the same code in another store passes.
            Assert.Equal(OperatoriRegCassa.CheckItemResult.CodiceNonUnivoco, Ops.CheckItem(NewOp(PV, "002", "", "Doppio")))
            Assert.Equal(OperatoriRegCassa.CheckItemResult.OK, Ops.CheckItem(NewOp(PV + 100, "002", "", "Altro negozio")))
            Assert.Equal(OperatoriRegCassa.CheckItemResult.OK, Ops.CheckItem(Read))
            Assert.Equal(OperatoriRegCassa.CheckItemResult.CodiceObbligatorio, Ops.CheckItem(NewOp(PV, "", "", "X")))
            Read.Descrizione = ""
            Assert.Equal(OperatoriRegCassa.CheckItemResult.DescrizioneObbligatoria, Ops.CheckItem(Read))

            Ops.DelItem(Anna)
            Assert.Equal(-1, Ops.GetItem(Anna.ID).ID)
        End Using
        ' The temporary log file is removed once the Using block has closed the class.
        File.Delete(LogFile)
    End Sub

    <Fact>
    Public Sub MakeItemAndStaleTimeStamp()
        Dim PV = CInt(_DB.Exec("INSERT INTO PuntoVendita (Codice, IDClusterPrezzi) VALUES (@P0, @P1); SELECT IDPV FROM PuntoVendita WHERE Codice = @P0", "E-OPV2", -1))
        Using Ops As New OperatoriRegCassa(_DB.DBParams)
            Assert.Equal(-1, Ops.GetItemID("ABCDEFGHIJKL", PV))
            ' With True the missing operator is created. The code is cut to its first 10
            ' characters, the description is "Operatore " plus that code, and the password is
            ' empty.
            Dim ID = Ops.GetItemID("ABCDEFGHIJKL", "E-OPV2", True)
            Dim Made = Ops.GetItem(ID)
            Assert.Equal({"ABCDEFGHIJ", "Operatore ABCDEFGHIJ", ""}, {Made.Codice, Made.Descrizione, Made.Password})
            ' The truncated code now finds the created row, so passing True creates nothing more.
            Assert.Equal(ID, Ops.GetItemID("ABCDEFGHIJ", PV, True))

            Dim Other = Ops.GetItem(ID)
            Other.Descrizione = "Seconda"
            Ops.UpdItem(Other)
            ' Made still carries the version from before Other's update. Both the update and the
            ' delete fail, and Other's description survives.
            Assert.Throws(Of SqlException)(Sub() Ops.UpdItem(Made))
            Assert.Throws(Of SqlException)(Sub() Ops.DelItem(Made))
            Assert.Equal("Seconda", Ops.GetItem(ID).Descrizione)
        End Using
    End Sub

End Class
