Imports System.Data.SqlClient
Imports RC = Sydadex.Anag.Classi.CheckItemResult
Imports RS = Sydadex.Anag.SottoClassi.CheckItemResult

''' <summary>Classi and SottoClassi: classes within a category, subclasses within a class.</summary>
Public Class ClassiTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture database is shared by the three tests, so class and subclass codes are kept
    ''' apart by their parent IDs.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' The description is "Classe " plus the code, which the read-back assertions compare against.
    ''' </summary>
    Private Shared Function NewClasse(IDCategoria As Integer, Codice As String) As Classi.Classe
        Dim C As New Classi.Classe
        C.SetDefault()
        C.IDCategoria = IDCategoria
        C.Codice = Codice
        C.Descrizione = "Classe " & Codice
        Return C
    End Function

    Private Shared Function NewSottoClasse(IDClasse As Integer, Codice As String) As SottoClassi.SottoClasse
        Dim S As New SottoClassi.SottoClasse
        S.SetDefault()
        S.IDClasse = IDClasse
        S.Codice = Codice
        S.Descrizione = "Sotto " & Codice
        Return S
    End Function

    <Fact>
    Public Sub KeepsClassesWithinTheirCategory()
        Using Cl As New Classi(_DB.DBParams)
            ' Both classes use the same code in different categories. Uniqueness holds only within
            ' a category, so B checks OK before being added. The apostrophe in the code must
            ' survive storage and every lookup.
            Dim A = NewClasse(1, "C'01"), B = NewClasse(2, "C'01")
            A.IDRepartoCassa = 7
            A.Nota = "nota"
            Cl.AddItem(A)
            Assert.Equal(RC.OK, Cl.CheckItem(B))
            Cl.AddItem(B)
            Dim Read = Cl.GetItem(A.ID)
            Assert.Equal({"C'01", "Classe C'01", "nota"}, {Read.Codice, Read.Descrizione, Read.Nota})
            Assert.Equal({1, 7}, {Read.IDCategoria, Read.IDRepartoCassa})
            ' GetItemID takes the category as well as the code, so the same code resolves to a
            ' different class in each category.
            Assert.Equal(A.ID, Cl.GetItemID(1, "C'01"))
            Assert.Equal(B.ID, Cl.GetItemID(2, "C'01"))

            ' Stale keeps the pre-update row version, so writing it back after the update must
            ' fail.
            Dim Stale = Read
            Read.Descrizione = "Ortaggi"
            Cl.UpdItem(Read)
            Assert.Equal("Ortaggi", Cl.GetItem(A.ID).Descrizione)
            Assert.Throws(Of SqlException)(Sub() Cl.UpdItem(Stale))

            ' The padded " C'01 " counts as a duplicate in category 2, so codes are compared after
            ' trimming.
            Assert.Equal(RC.CodiceNonUnivoco, Cl.CheckItem(NewClasse(2, " C'01 ")))
            Assert.Equal(RC.OK, Cl.CheckItem(Read))
            Assert.Equal(RC.CodiceObbligatorio, Cl.CheckItem(NewClasse(1, String.Empty)))
            Read.Descrizione = String.Empty
            Assert.Equal(RC.DescrizioneObbligatoria, Cl.CheckItem(Read))

            Cl.DelItem(B)
            Assert.Equal(-1, Cl.GetItem(B.ID).ID)
            ' Once B is deleted, the lookup in category 2 returns -1, while A in category 1 is
            ' untouched.
            Assert.Equal(-1, Cl.GetItemID(2, "C'01"))
            Assert.Throws(Of SqlException)(Sub() Cl.DelItem(Stale))
        End Using
    End Sub

    <Fact>
    Public Sub ClassLookupCreatesWithinItsCategory()
        Using Cl As New Classi(_DB.DBParams)
            ' Category -1 and an empty code both give -1 even with create True. Without the third
            ' argument nothing is created.
            Assert.Equal(-1, Cl.GetItemID(-1, "M1", True))
            Assert.Equal(-1, Cl.GetItemID(3, String.Empty, True))
            Assert.Equal(-1, Cl.GetItemID(3, "M1"))
            Dim M1 = Cl.GetItemID(3, "M1", True)
            Dim Read = Cl.GetItem(M1)
            Assert.Equal({"M1", "Classe M1"}, {Read.Codice, Read.Descrizione})
            ' A created class gets the derived description "Classe M1" and IDRepartoCassa -1.
            Assert.Equal({3, -1}, {Read.IDCategoria, Read.IDRepartoCassa})
            Assert.Equal(M1, Cl.GetItemID(3, "M1", True))
            ' The same code in category 4 creates a separate class, with "Altra" as its
            ' description.
            Dim Other = Cl.GetItemID(4, "M1", True, "Altra")
            Assert.NotEqual(M1, Other)
            Assert.Equal("Altra", Cl.GetItem(Other).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub KeepsSubclassesWithinTheirClass()
        Using SC As New SottoClassi(_DB.DBParams)
            ' Subclasses in classes 10 and 11 may share the code S1, as with classes across
            ' categories.
            Dim A = NewSottoClasse(10, "S1"), B = NewSottoClasse(11, "S1")
            A.Nota = "nota"
            SC.AddItem(A)
            Assert.Equal(RS.OK, SC.CheckItem(B))
            SC.AddItem(B)
            Dim Read = SC.GetItem(A.ID)
            Assert.Equal({"S1", "Sotto S1", "nota"}, {Read.Codice, Read.Descrizione, Read.Nota})
            Assert.Equal(10, Read.IDClasse)

            Dim Stale = Read
            Read.Descrizione = "Mele"
            SC.UpdItem(Read)
            Assert.Equal("Mele", SC.GetItem(A.ID).Descrizione)
            Assert.Throws(Of SqlException)(Sub() SC.UpdItem(Stale))

            ' The trailing blank is ignored, so "S1 " in class 11 is a duplicate.
            Assert.Equal(RS.CodiceNonUnivoco, SC.CheckItem(NewSottoClasse(11, "S1 ")))
            Assert.Equal(RS.OK, SC.CheckItem(Read))
            Assert.Equal(RS.CodiceObbligatorio, SC.CheckItem(NewSottoClasse(10, String.Empty)))
            Read.Descrizione = String.Empty
            Assert.Equal(RS.DescrizioneObbligatoria, SC.CheckItem(Read))

            ' An unknown parent (-1) gives -1 even with create True, while an existing code in
            ' class 10 is found rather than duplicated.
            Assert.Equal(-1, SC.GetItemID(-1, "S1", True))
            Assert.Equal(A.ID, SC.GetItemID(10, "S1", True))
            Assert.Equal(-1, SC.GetItemID(12, "S1"))
            Dim Made = SC.GetItemID(12, "S1", True)
            ' A subclass made by the lookup is described "Sotto Classe " plus the code. This
            ' differs from the "Sotto " prefix the helper uses.
            Assert.Equal({"Sotto Classe S1", "12"}, {SC.GetItem(Made).Descrizione, SC.GetItem(Made).IDClasse.ToString})

            SC.DelItem(B)
            Assert.Equal(-1, SC.GetItem(B.ID).ID)
            Assert.Throws(Of SqlException)(Sub() SC.DelItem(Stale))
        End Using
    End Sub

End Class
