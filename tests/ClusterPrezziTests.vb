Imports System.Data.SqlClient

''' <summary>
''' ClusterPrezzi end to end with the lookup of the default cluster (its own database, because
''' GetItemID counts every cluster), and the inherited integer-code calls of PrioritaOrdini.
''' </summary>
Public Class ClusterPrezziTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' This class gets its own fixture database because the no-argument GetItemID looks at every
    ''' cluster in the table.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewCluster(Codice As String, Descrizione As String) As ClusterPrezzi.ClusterPrezzo
        Dim C As New ClusterPrezzi.ClusterPrezzo
        C.SetDefault()
        C.Codice = Codice
        C.Descrizione = Descrizione
        Return C
    End Function

    <Fact>
    Public Sub KeepsClustersAndFindsTheDefault()
        Using CP As New ClusterPrezzi(_DB.DBParams)
            ' With no clusters, GetItemID() gives -1, and with exactly one cluster it gives that
            ' one. Two clusters with none flagged give -1 again, until FLDefault marks one.
            Assert.Equal(-1, CP.GetItemID())
            Dim A = NewCluster("CL-A", "Listino A"), B = NewCluster("CL-B", "Listino B")
            CP.AddItem(A)
            Assert.Equal(A.ID, CP.GetItemID())
            CP.AddItem(B)
            Assert.Equal(-1, CP.GetItemID())

            ' FLDefault is set with direct SQL, outside the class under test.
            _DB.Exec("UPDATE ClusterPrezzi SET FLDefault = 1 WHERE IDClusterPrezzi = @P0", B.ID)
            Assert.Equal(B.ID, CP.GetItemID())

            Dim Read = CP.GetItem(B.ID)
            Assert.Equal({"CL-B", "Listino B"}, {Read.Codice, Read.Descrizione})
            Read.Descrizione = "Listino B ingrosso"
            CP.UpdItem(Read)
            Assert.Equal("Listino B ingrosso", CP.GetItem(B.ID).Descrizione)
            ' The default flag survives UpdItem, even though the descriptions are rewritten.
            Assert.Equal(B.ID, CP.GetItemID())
            ' B still holds the row version from AddItem, so once Read has been saved, both the
            ' update and the delete with B fail.
            Assert.Throws(Of SqlException)(Sub() CP.UpdItem(B))
            Assert.Throws(Of SqlException)(Sub() CP.DelItem(B))

            CP.DelItem(Read)
            Assert.Equal(-1, CP.GetItem(B.ID).ID)
            ' After B is deleted only A is left, so it is returned again as the single cluster.
            Assert.Equal(A.ID, CP.GetItemID())
        End Using
    End Sub

End Class

Public Class PrioritaOrdiniTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The priority rows are inserted with direct SQL; the class's own calls only read them.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    <Fact>
    Public Sub InheritedCallsUseTheIntegerCode()
        ' Code 20 is inserted before 10, so the sorted result proves ordering by Codice rather
        ' than insertion order.
        For Each Cod In {20, 10}
            _DB.Exec("INSERT INTO PrioritaOrdini (Codice, Descrizione) VALUES (@P0, @P1)", Cod, "Priorita " & Cod)
        Next
        Using PO As New PrioritaOrdini(_DB.DBParams)
            ' The inherited lookups take and return the integer code. An unknown code or ID gives
            ' -1.
            Dim ID = PO.GetItemID(20)
            Assert.True(ID > 0)
            Assert.Equal(-1, PO.GetItemID(30))
            Assert.Equal(20, PO.GetItemCode(ID))
            Assert.Equal(-1, PO.GetItemCode(-5))
            Assert.Equal({10, 20}, PO.GetItemCodes(Sort:="Codice"))
        End Using
    End Sub

End Class
