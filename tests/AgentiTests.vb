Imports System.Data.SqlClient

''' <summary>
''' Agenti end to end, and the generic calls that every class inherits from the AnagBase
''' classes, tested once through Agenti.
''' </summary>
Public Class AgentiTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' One fixture instance is shared by every test in this class, so all tests write to the same
    ''' database; each test uses its own codes (ROSSI and BIANCHI, STALE, GEN-) so that their rows
    ''' and counts don't collide.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Builds an unsaved agent: SetDefault fills the remaining fields, then the code and
    ''' description are set.
    ''' </summary>
    Private Shared Function NewAgente(Codice As String, Descrizione As String) As Agenti.Agente
        Dim A As New Agenti.Agente
        A.SetDefault()
        A.Codice = Codice
        A.Descrizione = Descrizione
        Return A
    End Function

    <Fact>
    Public Sub KeepsAgents()
        Using Agenti As New Agenti(_DB.DBParams)
            Dim Rossi = NewAgente("ROSSI", "Mario Rossi"), Bianchi = NewAgente("BIANCHI", "Anna Bianchi")
            Rossi.Nota = "zona nord"
            Agenti.AddItem(Rossi)
            Agenti.AddItem(Bianchi)
            ' AddItem is expected to write the new ID back into the object passed in, with IDs
            ' rising in insertion order.
            Assert.True(Rossi.ID > 0 AndAlso Bianchi.ID > Rossi.ID)

            Dim Read = Agenti.GetItem(Rossi.ID)
            Assert.Equal({"ROSSI", "Mario Rossi", "zona nord"}, {Read.Codice, Read.Descrizione, Read.Nota})
            ' A newly added agent reads 0 in NumCliFatt, a column that ItemListSchema also lists.
            Assert.Equal(0, Read.NumCliFatt)

            Read.Descrizione = "Mario Rossi Nord"
            Agenti.UpdItem(Read)
            Assert.Equal("Mario Rossi Nord", Agenti.GetItem(Rossi.ID).Descrizione)

            Dim Duplicate = NewAgente("BIANCHI", "Altro")
            Assert.Equal(Agenti.CheckItemResult.CodiceNonUnivoco, Agenti.CheckItem(Duplicate))
            ' Read still carries the code ROSSI yet checks OK, so the uniqueness check does not
            ' count the item's own row; clearing the description then fails on the description
            ' rule.
            Assert.Equal(Agenti.CheckItemResult.OK, Agenti.CheckItem(Read))
            Read.Descrizione = String.Empty
            Assert.Equal(Agenti.CheckItemResult.DescrizioneObbligatoria, Agenti.CheckItem(Read))

            Agenti.DelItem(Bianchi)
            ' A missing ID is answered with an item whose ID is -1, not with Nothing.
            Assert.Equal(-1, Agenti.GetItem(Bianchi.ID).ID)
            Assert.Equal(Rossi.ID, Agenti.GetItem(Rossi.ID).ID)
        End Using
    End Sub

    <Fact>
    Public Sub StaleTimeStampIsRefused()
        Using Agenti As New Agenti(_DB.DBParams)
            Dim A = NewAgente("STALE", "Prima")
            Agenti.AddItem(A)
            ' Other is a fresh read, and its update leaves A holding the older time stamp; the
            ' update and the delete through A are then expected to fail with SqlException and
            ' leave Seconda stored.
            Dim Other = Agenti.GetItem(A.ID)
            Other.Descrizione = "Seconda"
            Agenti.UpdItem(Other)
            A.Descrizione = "Terza"
            Assert.Throws(Of SqlException)(Sub() Agenti.UpdItem(A))
            Assert.Throws(Of SqlException)(Sub() Agenti.DelItem(A))
            Assert.Equal("Seconda", Agenti.GetItem(A.ID).Descrizione)
        End Using
    End Sub

    <Fact>
    Public Sub InheritedCallsReadTheView()
        Using Agenti As New Agenti(_DB.DBParams)
            Dim IDs As New List(Of Integer)
            ' Codes are inserted out of order, so IDs(0) to IDs(4) belong to GEN-C, GEN-A, GEN-E,
            ' GEN-B and GEN-D; the ordered results below prove sorting, not insertion order.
            For Each Cod In {"GEN-C", "GEN-A", "GEN-E", "GEN-B", "GEN-D"}
                Dim A = NewAgente(Cod, "Agente " & Cod)
                Agenti.AddItem(A)
                IDs.Add(A.ID)
            Next
            Const Gen As String = "Codice LIKE 'GEN-%'"

            ' ItemList returns only the requested columns, with IDAgente as primary key and the
            ' table named Agente.
            Dim DT = Agenti.ItemList({"IDAgente", "Codice"}, Gen, "Codice DESC")
            Assert.Equal({"IDAgente", "Codice"}, DT.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName))
            Assert.Equal({"GEN-E", "GEN-D", "GEN-C", "GEN-B", "GEN-A"}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Codice").ToString))
            Assert.Equal("IDAgente", DT.PrimaryKey.Single.ColumnName)
            Assert.Equal("Agente", DT.TableName)
            Assert.True(Agenti.ItemListSchema().Columns.Contains("NumCliFatt"))

            Dim HT = Agenti.HTItemList("Codice", "Descrizione", Gen)
            Assert.Equal(5, HT.Count)
            Assert.Equal("Agente GEN-B", CStr(HT("GEN-B")))

            Assert.Equal(5, Agenti.Count(Gen))
            ' Five matches in pages of two give 3 pages (5 / 2 rounded up); no matches give 0.
            Assert.Equal(3, Agenti.GetPageCount(2, Gen))
            Assert.Equal(0, Agenti.GetPageCount(2, "Codice = 'NONE'"))

            ' The top 2 by Codice are GEN-A and GEN-B, that is IDs(1) and IDs(3); page 2 of size 2
            ' holds the third and fourth, GEN-C and GEN-D, so pages count from 1.
            Assert.Equal({IDs(1), IDs(3)}, Agenti.GetItemIDs(Gen, "Codice", 2))
            Assert.Equal({IDs(0), IDs(4)}, Agenti.GetPageIDs(2, 2, Gen, "Codice"))
            Assert.Equal({"GEN-A", "GEN-B", "GEN-C"}, Agenti.GetItemCodes(Gen, "Codice", 3))

            Assert.Equal(IDs(2), Agenti.GetItemID("GEN-E"))
            ' Unknown codes give -1, and unknown IDs give an empty string.
            Assert.Equal(-1, Agenti.GetItemID("GEN-Z"))
            Assert.Equal("GEN-E", Agenti.GetItemCode(IDs(2)))
            Assert.Equal(String.Empty, Agenti.GetItemCode(-5))
            Assert.True(Agenti.ItemCodExist("GEN-A"))
            Assert.False(Agenti.ItemCodExist("GEN-Z"))
        End Using
    End Sub

    ''' <summary>A table with 64-bit IDs and integer codes, through AnagBaseItemWithInt64IDAndIntCode.</summary>
    Private Class Chiusure
        Inherits AnagBaseItemWithInt64IDAndIntCode
        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Names the 64-bit key column IDRegCassaEOD and the code column NumChiusura, which
            ' GetItemID and GetItemCode in the test below translate between.
            MyBase.New(DBParams, "RegistratoreCassa_EOD", "RegistratoreCassa_EOD", "IDRegCassaEOD", "NumChiusura", {"IDRegCassaEOD"})
        End Sub
    End Class

    <Fact>
    Public Sub Int64IDsAboveTheInt32Range()
        ' 3,000,000,000 is above Int32.MaxValue (2,147,483,647), so any 32-bit conversion along
        ' the ID path would overflow; Exec inserts the row so that the ID is set explicitly rather
        ' than generated.
        Const ID As Long = 3000000000L
        _DB.Exec("INSERT INTO RegistratoreCassa_EOD (IDRegCassaEOD, IDRegCassa, NumChiusura, Data) VALUES (@P0, 1, 42, @P1)", ID, #2026-01-01#)
        Using Chiusure As New Chiusure(_DB.DBParams)
            Assert.Equal(ID, Chiusure.GetItemID(42))
            Assert.Equal(42, Chiusure.GetItemCode(ID))
            Assert.Equal({ID}, Chiusure.GetItemIDs("NumChiusura = 42"))
            Assert.Equal({ID}, Chiusure.GetPageIDs(1, 10, "NumChiusura = 42"))
        End Using
    End Sub

End Class
