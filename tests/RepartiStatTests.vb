Imports System.Data.SqlClient
Imports RP = Sydadex.Anag.RepartiStatPV.CheckItemResult
Imports RS = Sydadex.Anag.RepartiStatSede.CheckItemResult

''' <summary>RepartiStatPV and RepartiStatSede: statistical departments of a store and of the head office.</summary>
Public Class RepartiStatTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture serves both tests. Store departments use P codes and head-office ones use S
    ''' codes, which the LIKE filter below depends on.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Department of a given store, with a description built from the code.
    ''' </summary>
    Private Shared Function NewRepPV(IDPV As Integer, Codice As String) As RepartiStatPV.RepartoStatPV
        Dim R As New RepartiStatPV.RepartoStatPV
        R.SetDefault()
        R.IDPV = IDPV
        R.Codice = Codice
        R.Descrizione = "Statistico " & Codice
        Return R
    End Function

    ''' <summary>
    ''' Head-office department: no store, only a code and a description.
    ''' </summary>
    Private Shared Function NewRepSede(Codice As String) As RepartiStatSede.RepartoStatSede
        Dim R As New RepartiStatSede.RepartoStatSede
        R.SetDefault()
        R.Codice = Codice
        R.Descrizione = "Sede " & Codice
        Return R
    End Function

    <Fact>
    Public Sub KeepsStoreStatisticalDepartments()
        Using Rep As New RepartiStatPV(_DB.DBParams)
            Dim A = NewRepPV(1, "P1"), B = NewRepPV(2, "P1"), C = NewRepPV(1, "P2")
            ' IDRepStatSede is a bare number here; no head-office department 9 is created.
            A.IDRepStatSede = 9
            Rep.AddItem(A)
            ' B reuses A's code in another store and checks OK, so a code need only be unique
            ' within its store.
            Assert.Equal(RP.OK, Rep.CheckItem(B))
            Rep.AddItem(B)
            Rep.AddItem(C)
            Assert.True(A.ID > 0 AndAlso B.ID > A.ID AndAlso C.ID > B.ID)

            Dim Read = Rep.GetItem(A.ID)
            Assert.Equal({"P1", "Statistico P1"}, {Read.Codice, Read.Descrizione})
            Assert.Equal({1, 9}, {Read.IDPV, Read.IDRepStatSede})
            ' Looked up by store first, then code.
            Assert.Equal(B.ID, Rep.GetItemID(2, "P1"))

            Dim Stale = Read
            Read.Descrizione = "Freschi"
            Rep.UpdItem(Read)
            Assert.Equal("Freschi", Rep.GetItem(A.ID).Descrizione)
            Assert.Throws(Of SqlException)(Sub() Rep.UpdItem(Stale))

            ' The padded " P1 " still clashes with B in store 2, so blanks around the code are
            ' ignored in the comparison.
            Assert.Equal(RP.CodiceNonUnivoco, Rep.CheckItem(NewRepPV(2, " P1 ")))
            Assert.Equal(RP.OK, Rep.CheckItem(Read))
            Assert.Equal(RP.CodiceObbligatorio, Rep.CheckItem(NewRepPV(1, String.Empty)))
            Read.Descrizione = String.Empty
            Assert.Equal(RP.DescrizioneObbligatoria, Rep.CheckItem(Read))

            ' ItemList takes columns, a filter and a sort. Store 1 has P1 and P2, and they come
            ' back in descending order.
            Dim DT = Rep.ItemList({"IDRepStatPV", "Codice"}, "IDPV = 1", "Codice DESC")
            Assert.Equal({"P2", "P1"}, DT.Rows.Cast(Of DataRow).Select(Function(Row) Row("Codice").ToString))

            Assert.Equal(-1, Rep.GetItemID(3, "P9"))
            ' With True, P9 is created in store 3 as "Reparto P9", and asking again returns that
            ' ID.
            Dim Made = Rep.GetItemID(3, "P9", True)
            Assert.Equal({"Reparto P9", "3"}, {Rep.GetItem(Made).Descrizione, Rep.GetItem(Made).IDPV.ToString})
            Assert.Equal(Made, Rep.GetItemID(3, "P9", True))

            ' B was never updated, so it deletes, while Stale is refused.
            Rep.DelItem(B)
            Assert.Equal(-1, Rep.GetItem(B.ID).ID)
            Assert.Throws(Of SqlException)(Sub() Rep.DelItem(Stale))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsHeadOfficeStatisticalDepartments()
        Using Rep As New RepartiStatSede(_DB.DBParams)
            Dim A = NewRepSede("S1"), B = NewRepSede("S2")
            Rep.AddItem(A)
            Rep.AddItem(B)
            Assert.True(A.ID > 0 AndAlso B.ID > A.ID)
            Dim Read = Rep.GetItem(A.ID)
            Assert.Equal({"S1", "Sede S1"}, {Read.Codice, Read.Descrizione})

            Dim Stale = Read
            Read.Descrizione = "Alimentari"
            Rep.UpdItem(Read)
            Assert.Equal("Alimentari", Rep.GetItem(A.ID).Descrizione)
            Assert.Throws(Of SqlException)(Sub() Rep.UpdItem(Stale))

            ' "S2 " with a trailing blank clashes with the saved S2.
            Assert.Equal(RS.CodiceNonUnivoco, Rep.CheckItem(NewRepSede("S2 ")))
            Assert.Equal(RS.OK, Rep.CheckItem(Read))
            Assert.Equal(RS.CodiceObbligatorio, Rep.CheckItem(NewRepSede(String.Empty)))
            Read.Descrizione = String.Empty
            Assert.Equal(RS.DescrizioneObbligatoria, Rep.CheckItem(Read))

            Dim DT = Rep.ItemList({"IDRepStatSede", "Codice"}, "Codice LIKE 'S%'", "Codice DESC")
            Assert.Equal({"S2", "S1"}, DT.Rows.Cast(Of DataRow).Select(Function(Row) Row("Codice").ToString))

            ' Every call here passes 1 ahead of the code. S2 is found, and the unknown S9 gives
            ' -1.
            Assert.Equal(B.ID, Rep.GetItemID(1, "S2"))
            Assert.Equal(-1, Rep.GetItemID(1, "S9"))
            ' With True, S9 is created as "Reparto S9", and the second call returns the same ID.
            Dim Made = Rep.GetItemID(1, "S9", True)
            Assert.Equal("Reparto S9", Rep.GetItem(Made).Descrizione)
            Assert.Equal(Made, Rep.GetItemID(1, "S9", True))

            Rep.DelItem(B)
            Assert.Equal(-1, Rep.GetItem(B.ID).ID)
            Assert.Throws(Of SqlException)(Sub() Rep.DelItem(Stale))
        End Using
    End Sub

End Class
