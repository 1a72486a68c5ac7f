Imports System.Data.SqlClient

''' <summary>FornDepositi: a supplier's depots, looked up by supplier and code.</summary>
Public Class FornDepositiTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' The description is derived from the code, so "N" becomes "Deposito N". Later asserts rely on
    ''' that text.
    ''' </summary>
    Private Shared Function NewDeposito(IDFornitore As Integer, Codice As String) As FornDepositi.FornDeposito
        Dim D As New FornDepositi.FornDeposito
        D.SetDefault()
        D.IDFornitore = IDFornitore
        D.Codice = Codice
        D.Descrizione = "Deposito " & Codice
        Return D
    End Function

    <Fact>
    Public Sub KeepsSupplierDepots()
        Using Depositi As New FornDepositi(_DB.DBParams)
            Dim Nord = NewDeposito(1, "N"), Sud = NewDeposito(1, "S")
            ' IDReparti is an array of strings. It comes back as the same list, and an update
            ' replaces it whole, so {"4", "7"} becomes {"9"}.
            Nord.IDReparti = {"4", "7"}
            Nord.Nota = "rampa 2"
            Depositi.AddItem(Nord)
            Depositi.AddItem(Sud)
            Assert.True(Nord.ID > 0 AndAlso Sud.ID > Nord.ID)

            Dim Read = Depositi.GetItem(Nord.ID)
            Assert.Equal({"N", "Deposito N", "rampa 2"}, {Read.Codice, Read.Descrizione, Read.Nota})
            Assert.Equal(1, Read.IDFornitore)
            Assert.Equal({"4", "7"}, Read.IDReparti)

            Read.IDReparti = {"9"}
            Depositi.UpdItem(Read)
            Assert.Equal({"9"}, Depositi.GetItem(Nord.ID).IDReparti)
            ' Nord still holds the version from its AddItem, while the update made through Read
            ' moved the stored version on. Both calls made with Nord must therefore fail.
            Nord.Descrizione = "stale"
            Assert.Throws(Of SqlException)(Sub() Depositi.UpdItem(Nord))
            Assert.Throws(Of SqlException)(Sub() Depositi.DelItem(Nord))

            ' With False as the third argument GetItemID only looks up; supplier 2 has no depot
            ' "S", so the result is -1.
            Assert.Equal(Sud.ID, Depositi.GetItemID(1, "S", False))
            Assert.Equal(-1, Depositi.GetItemID(2, "S", False))
            ' Code uniqueness spans suppliers. Supplier 2 with code "S" is refused because
            ' supplier 1 already has "S", even though GetItemID(2, "S") finds nothing.
            Assert.Equal(FornDepositi.CheckItemResult.CodiceNonUnivoco, Depositi.CheckItem(NewDeposito(2, "S")))
            ' A saved item does not clash with itself.
            Assert.Equal(FornDepositi.CheckItemResult.OK, Depositi.CheckItem(Read))

            Depositi.DelItem(Sud)
            Assert.Equal(-1, Depositi.GetItem(Sud.ID).ID)
            Assert.Equal(-1, Depositi.GetItemID(1, "S", False))
        End Using
    End Sub

    <Fact>
    Public Sub MakeItemAndCheckRules()
        Using Depositi As New FornDepositi(_DB.DBParams)
            Assert.Equal(-1, Depositi.GetItemID(5, "MK'1", False))
            ' With True a missing depot is created and its key returned, and a second call returns
            ' that same key. A code containing a quote is stored and found unchanged.
            Dim ID = Depositi.GetItemID(5, "MK'1", True)
            Assert.True(ID > 0)
            Assert.Equal(ID, Depositi.GetItemID(5, "MK'1", True))
            Dim Made = Depositi.GetItem(ID)
            ' A created depot gets "Deposito " followed by its code as its description.
            Assert.Equal({"MK'1", "Deposito MK'1"}, {Made.Codice, Made.Descrizione})
            Assert.Equal(5, Made.IDFornitore)

            ' An empty code gives CodiceObbligatorio. With a code present, an empty description
            ' gives DescrizioneObbligatoria.
            Assert.Equal(FornDepositi.CheckItemResult.CodiceObbligatorio, Depositi.CheckItem(NewDeposito(5, "")))
            Dim D = NewDeposito(5, "MK-2")
            D.Descrizione = ""
            Assert.Equal(FornDepositi.CheckItemResult.DescrizioneObbligatoria, Depositi.CheckItem(D))
        End Using
    End Sub

End Class
