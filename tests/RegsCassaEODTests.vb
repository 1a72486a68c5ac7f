Imports System.Data.SqlClient

''' <summary>The end-of-day closures of a register, found by register, closure number, date and time.</summary>
Public Class RegsCassaEODTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    Private Shared Function NewEOD(IDRegCassa As Integer, Num As Integer, Data As Date, Corrispettivo As Decimal) As RegsCassaEOD.RegCassaEOD
        Dim E As New RegsCassaEOD.RegCassaEOD
        E.SetDefault()
        E.IDRegCassa = IDRegCassa : E.NumChiusura = Num : E.Data = Data : E.Corrispettivo = Corrispettivo
        Return E
    End Function

    ''' <summary>
    ''' Reads FLEsportato for one closure through ItemList, using a filter built from the ID. An ID
    ''' with no row makes Rows(0) throw.
    ''' </summary>
    Private Shared Function Exported(EODs As RegsCassaEOD, ID As Long) As Boolean
        Return CBool(EODs.ItemList({"FLEsportato"}, "IDRegCassaEOD = " & ID).Rows(0)(0))
    End Function

    <Fact>
    Public Sub KeepsClosures()
        ' The seconds matter, because GetItemID matches on the full date and time.
        Dim Sera = #2026-03-10 22:15:30#
        Using EODs As New RegsCassaEOD(_DB.DBParams)
            Dim E1 = NewEOD(3, 41, Sera, 1234.56D), E2 = NewEOD(3, 42, Sera.AddDays(1), 99D)
            E1.Progressivo = 98765.43D : E1.ValAnnulli = 1.5D : E1.ValResi = 2.25D : E1.ValSconti = 3D
            E1.NumTransAbortite = 2 : E1.ValTransAbortite = 7.1D
            ' 123456789012 does not fit in an Integer, so the read-back shows that IDTrasm
            ' round-trips as a Long.
            E1.CodStatoTrasm = RegsCassaEOD.StatoTrasm.TrasmessoSenzaRisposta : E1.IDTrasm = 123456789012L
            EODs.AddItem(E1)
            EODs.AddItem(E2)
            Assert.True(E1.ID > 0 AndAlso E2.ID > E1.ID)

            Dim Read = EODs.GetItem(E1.ID)
            Assert.Equal({3, 41}, {Read.IDRegCassa, Read.NumChiusura})
            Assert.Equal(Sera, Read.Data)
            Assert.Equal({1234.56D, 98765.43D, 1.5D, 2.25D, 3D, 7.1D}, {Read.Corrispettivo, Read.Progressivo, Read.ValAnnulli, Read.ValResi, Read.ValSconti, Read.ValTransAbortite})
            ' NumTransAbortite reads back as a Short, hence 2S.
            Assert.Equal(2S, Read.NumTransAbortite)
            Assert.Equal(RegsCassaEOD.StatoTrasm.TrasmessoSenzaRisposta, Read.CodStatoTrasm)
            Assert.Equal(123456789012L, Read.IDTrasm)
            Assert.Equal(-1L, EODs.GetItem(-5).ID)

            ' A closure is found only by register, number and exact timestamp. The date alone, one
            ' second later, another number or another register each give -1.
            Assert.Equal(E1.ID, EODs.GetItemID(3, 41, Sera))
            Assert.Equal(E2.ID, EODs.GetItemID(3, 42, Sera.AddDays(1)))
            Assert.Equal(-1L, EODs.GetItemID(3, 41, Sera.Date))
            Assert.Equal(-1L, EODs.GetItemID(3, 41, Sera.AddSeconds(1)))
            Assert.Equal(-1L, EODs.GetItemID(3, 42, Sera))
            Assert.Equal(-1L, EODs.GetItemID(4, 41, Sera))

            Read.CodStatoTrasm = RegsCassaEOD.StatoTrasm.Trasmesso
            Read.Corrispettivo = 1300D
            EODs.UpdItem(Read)
            Dim Again = EODs.GetItem(E1.ID)
            Assert.Equal(RegsCassaEOD.StatoTrasm.Trasmesso, Again.CodStatoTrasm)
            Assert.Equal(1300D, Again.Corrispettivo)

            Assert.False(Exported(EODs, E1.ID))
            ' Setting the flag twice raises nothing and leaves it True, while the other closure
            ' stays unflagged.
            EODs.SetExportFlag(E1.ID)
            EODs.SetExportFlag(E1.ID)
            Assert.True(Exported(EODs, E1.ID))
            Assert.False(Exported(EODs, E2.ID))

            E1.Corrispettivo = 1D
            ' E1 still holds its insert stamp, so the update is refused and the stored value stays
            ' 1300.
            Assert.Throws(Of SqlException)(Sub() EODs.UpdItem(E1))
            Assert.Equal(1300D, EODs.GetItem(E1.ID).Corrispettivo)
        End Using
    End Sub

End Class
