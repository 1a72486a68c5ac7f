Imports System.Data.SqlClient

''' <summary>
''' ContiCorrente end to end (an update followed by a delete of the same item), its CheckItem
''' rules and the stale row version check of its procedures.
''' </summary>
Public Class ContiCorrenteTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture instance is handed to every test of this class through xUnit's IClassFixture, so
    ''' the tests share its DBParams and each uses codes of its own.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved account on top of SetDefault with only code, description and IBAN set.
    ''' Every other field keeps its default, and the key is filled in later by AddItem.
    ''' </summary>
    Private Shared Function NewConto(Codice As String, Descrizione As String, IBAN As String) As ContiCorrente.ContoCorrente
        Dim C As New ContiCorrente.ContoCorrente
        C.SetDefault()
        C.Codice = Codice
        C.Descrizione = Descrizione
        C.IBAN = IBAN
        Return C
    End Function

    <Fact>
    Public Sub KeepsBankAccounts()
        Using CC As New ContiCorrente(_DB.DBParams)
            Dim A = NewConto("CC-A", "Banca A", "IT60X0542811101000000123456"), B = NewConto("CC-B", "Banca B", "IT02A0301503200000003517230")
            A.ABI = "05428" : A.CAB = "11101" : A.Conto = "000000123456" : A.Nota = "principale"
            CC.AddItem(A)
            CC.AddItem(B)
            ' AddItem writes the new key back into the object it is given. Keys grow in insertion
            ' order, which the B.ID > A.ID check relies on.
            Assert.True(A.ID > 0 AndAlso B.ID > A.ID)

            Dim Read = CC.GetItem(A.ID)
            ' Every text field set before AddItem must come back unchanged from GetItem. The two
            ' arrays are compared element by element.
            Assert.Equal({"CC-A", "Banca A", "IT60X0542811101000000123456", "05428", "11101", "000000123456", "principale"},
                         {Read.Codice, Read.Descrizione, Read.IBAN, Read.ABI, Read.CAB, Read.Conto, Read.Nota})

            Read.Descrizione = "Banca A Sede"
            CC.UpdItem(Read)
            ' UpdItem keeps the key: the item read back still has A's ID.
            Assert.Equal(A.ID, Read.ID)
            Assert.Equal("Banca A Sede", CC.GetItem(A.ID).Descrizione)
            ' An unsaved item that reuses B's code is refused even though all its other fields
            ' differ.
            Assert.Equal(ContiCorrente.CheckItemResult.CodiceNonUnivoco, CC.CheckItem(NewConto("CC-B", "Altra", "IT00"), False))

            CC.DelItem(Read)
            ' GetItem on a deleted key returns an item whose ID is -1 rather than Nothing, so
            ' callers test the ID.
            Assert.Equal(-1, CC.GetItem(A.ID).ID)
            ' Deleting A leaves B in place, and B is still found by its code.
            Assert.Equal(B.ID, CC.GetItemID("CC-B"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckItemRules()
        Using CC As New ContiCorrente(_DB.DBParams)
            Dim C = NewConto(String.Empty, "Senza codice", "IT00")
            ' The second argument decides whether an empty code is an error: True gives
            ' CodiceObbligatorio, False lets it through.
            Assert.Equal(ContiCorrente.CheckItemResult.CodiceObbligatorio, CC.CheckItem(C, True))
            Assert.Equal(ContiCorrente.CheckItemResult.OK, CC.CheckItem(C, False))
            CC.AddItem(C)
            ' An empty code is checked for uniqueness too; the item itself is excluded by its ID.
            Assert.Equal(ContiCorrente.CheckItemResult.OK, CC.CheckItem(C, False))
            ' A second unsaved item with the same empty code clashes with the saved one, so it is
            ' reported as not unique.
            Assert.Equal(ContiCorrente.CheckItemResult.CodiceNonUnivoco, CC.CheckItem(NewConto(String.Empty, "Altro", "IT00"), False))
            ' With a code present, an empty description gives DescrizioneObbligatoria. With code
            ' and description present, an empty IBAN gives IBANObbligatorio.
            Assert.Equal(ContiCorrente.CheckItemResult.DescrizioneObbligatoria, CC.CheckItem(NewConto("CK-1", String.Empty, "IT00"), True))
            Assert.Equal(ContiCorrente.CheckItemResult.IBANObbligatorio, CC.CheckItem(NewConto("CK-1", "Conto", String.Empty), True))
        End Using
    End Sub

    <Fact>
    Public Sub StaleRowVersionIsRefused()
        Using CC As New ContiCorrente(_DB.DBParams)
            Dim A = NewConto("STALE", "Prima", "IT00")
            CC.AddItem(A)
            Dim Other = CC.GetItem(A.ID)
            Other.Descrizione = "Seconda"
            ' Other carries the row version read by GetItem, and this update moves the stored
            ' version on, so A's copy from AddItem is now out of date.
            CC.UpdItem(Other)
            A.Descrizione = "Terza"
            ' Both the update and the delete made with the old version raise SqlException. The row
            ' keeps the description written through Other, as the last check shows.
            Assert.Throws(Of SqlException)(Sub() CC.UpdItem(A))
            Assert.Throws(Of SqlException)(Sub() CC.DelItem(A))
            Assert.Equal("Seconda", CC.GetItem(A.ID).Descrizione)
        End Using
    End Sub

End Class
