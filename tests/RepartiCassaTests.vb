Imports System.Data.SqlClient
Imports R = Sydadex.Anag.RepartiCassa.CheckItemResult

''' <summary>RepartiCassa: cash departments, their register code, scale counter, default and tobacco department.</summary>
Public Class RepartiCassaTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' The fixture is shared, so the two tests use different department codes: 101 and 102, then
    ''' 201 and 209.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Integer codes, with SetDefault supplying the rest. A department that never sets
    ''' IDBancoBilancia reports -1.
    ''' </summary>
    Private Shared Function NewReparto(Codice As Integer) As RepartiCassa.RepartoCassa
        Dim R As New RepartiCassa.RepartoCassa
        R.SetDefault()
        R.Codice = Codice
        R.Descrizione = "Reparto " & Codice
        Return R
    End Function

    <Fact>
    Public Sub KeepsCashDepartments()
        Using Rep As New RepartiCassa(_DB.DBParams)
            Dim Frutta = NewReparto(101), Pane = NewReparto(102)
            Frutta.AliquotaIVA = 4D : Frutta.PercMargine = 30.5D : Frutta.IDBancoBilancia = 6
            Rep.AddItem(Frutta)
            Rep.AddItem(Pane)
            Assert.True(Frutta.ID > 0 AndAlso Pane.ID > Frutta.ID)

            Dim Read = Rep.GetItem(Frutta.ID)
            Assert.Equal({101, 6}, {Read.Codice, Read.IDBancoBilancia})
            Assert.Equal({4D, 30.5D}, {Read.AliquotaIVA, Read.PercMargine})
            Assert.Equal("Reparto 101", Read.Descrizione)
            Assert.False(Read.IsTabacchi)
            Assert.Equal(6, Rep.GetItemIDBancoBilancia(Frutta.ID))
            ' False asks only for a lookup, so nothing is created when the code is missing.
            Assert.Equal(Pane.ID, Rep.GetItemID(102, False))

            Dim Stale = Read
            Read.Descrizione = "Ortofrutta"
            Rep.UpdItem(Read)
            Assert.Equal("Ortofrutta", Rep.GetItem(Frutta.ID).Descrizione)
            ' After Read has been saved, the update through Stale is refused with SqlException.
            Assert.Throws(Of SqlException)(Sub() Rep.UpdItem(Stale))

            Assert.Equal(R.CodiceNonUnivoco, Rep.CheckItem(NewReparto(102)))
            ' -1 counts as no code for these integer codes.
            Assert.Equal(R.CodiceObbligatorio, Rep.CheckItem(NewReparto(-1)))
            Assert.Equal(R.OK, Rep.CheckItem(Read))
            Read.Descrizione = String.Empty
            Assert.Equal(R.DescrizioneObbligatoria, Rep.CheckItem(Read))

            Rep.DelItem(Pane)
            Assert.Equal(-1, Rep.GetItem(Pane.ID).ID)
            Assert.Throws(Of SqlException)(Sub() Rep.DelItem(Stale))
        End Using
    End Sub

    <Fact>
    Public Sub LookupsOfRegisterCodeScaleDefaultAndTobacco()
        Using Rep As New RepartiCassa(_DB.DBParams)
            Dim A = NewReparto(201)
            Rep.AddItem(A)
            ' A new department has no register code. One written with blanks around it reads back
            ' trimmed as "R5", and an unknown ID gives an empty string.
            Assert.Equal(String.Empty, Rep.GetItemCodiceCassa(A.ID))
            _DB.Exec("UPDATE RepartiCassa SET CodiceCassa = @P0 WHERE IDRepartoCassa = @P1", " R5 ", A.ID)
            Assert.Equal("R5", Rep.GetItemCodiceCassa(A.ID))
            Assert.Equal(String.Empty, Rep.GetItemCodiceCassa(-5))
            Assert.Equal(-1, Rep.GetItemIDBancoBilancia(A.ID))
            Assert.Equal(-1, Rep.GetItemIDBancoBilancia(-5))

            ' With True, the missing code 209 is created as "Reparto 209", and the next call
            ' returns the same ID.
            Assert.Equal(-1, Rep.GetItemID(209, False))
            Dim Made = Rep.GetItemID(209, True)
            Assert.Equal({"209", "Reparto 209"}, {Rep.GetItem(Made).Codice.ToString, Rep.GetItem(Made).Descrizione})
            Assert.Equal(Made, Rep.GetItemID(209, True))

            ' No department is the default until FLDefault is set on one.
            Assert.Equal(-1, Rep.GetDefaultItemID())
            _DB.Exec("UPDATE RepartiCassa SET FLDefault = @P0 WHERE IDRepartoCassa = @P1", True, Made)
            Assert.Equal(Made, Rep.GetDefaultItemID())

            ' Returns a department named Tabacchi with IsTabacchi set, and the same ID on a second
            ' call.
            Dim Tab = Rep.GetItemID_Tabacchi()
            Assert.Equal("Tabacchi", Rep.GetItem(Tab).Descrizione)
            Assert.True(Rep.GetItem(Tab).IsTabacchi)
            Assert.Equal(Tab, Rep.GetItemID_Tabacchi())
        End Using
    End Sub

End Class
