''' <summary>The calendar of the stores: closing days, imported sales data, the years and the days of a year.</summary>
Public Class PuntoVenditaCalendarioTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Both tests share this database, so they use different store IDs (1, 2 and 9, then 3 and 4).
    ''' No PuntoVendita rows are created for these IDs.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' Writes a calendar row straight to the table; the imported flag defaults to False.
    ''' </summary>
    Private Sub AddDay(IDPV As Integer, Data As Date, Optional Importato As Boolean = False)
        _DB.Exec("INSERT INTO PuntoVendita_Calendario (IDPV, Data, FLDCImportato) VALUES (@P0, @P1, @P2)", IDPV, Data, Importato)
    End Sub

    ''' <summary>
    ''' Keeps the row order, so callers can assert the order YearsList returns.
    ''' </summary>
    Private Shared Function Years(DT As DataTable) As Integer()
        Return DT.Rows.Cast(Of DataRow).Select(Function(R) CInt(R("Anno"))).ToArray
    End Function

    <Fact>
    Public Sub ListsYearsAndDays()
        Dim Anno = Now.Year
        AddDay(1, #2024-05-02#) : AddDay(1, #2024-05-01#, True) : AddDay(1, #2023-12-31#)
        AddDay(2, New Date(Anno, 1, 2)) : AddDay(2, #2021-07-01#)
        Using Cal As New PuntoVenditaCalendario(_DB.DBParams)
            ' Years come newest first, and the current year is appended when the store has no day
            ' in it. A store with no days gets only the current year, and with no argument the
            ' years of all stores are listed.
            Assert.Equal({2024, 2023, Anno}, Years(Cal.YearsList(1)))
            Assert.Equal({Anno, 2021}, Years(Cal.YearsList(2)))
            Assert.Equal({Anno}, Years(Cal.YearsList(9)))
            Assert.Equal({Anno, 2024, 2023, 2021}, Years(Cal.YearsList()))

            ' Days come in date order, with the imported flag as written.
            Dim Days = Cal.GetCalendarioPV(1, 2024)
            Assert.Equal({#2024-05-01#, #2024-05-02#}, Days.Rows.Cast(Of DataRow).Select(Function(R) CDate(R("Data"))))
            Assert.True(CBool(Days.Rows(0)("FLDCImportato")))
            Assert.Equal(1, Cal.GetCalendarioPV(1, 2023).Rows.Count)
            Assert.Equal(0, Cal.GetCalendarioPV(2, 2024).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MarksClosingAndImportedDays()
        AddDay(3, #2024-06-10#, True) : AddDay(3, #2024-06-11#) : AddDay(4, #2024-06-11#)
        Using Cal As New PuntoVenditaCalendario(_DB.DBParams)
            ' The time of day is ignored and no store is named, so an imported row of any store on
            ' that date counts. Unimported rows, or no rows, give False.
            Assert.True(Cal.CheckImportedDC(#2024-06-10 15:30#))
            Assert.False(Cal.CheckImportedDC(#2024-06-11#))
            Assert.False(Cal.CheckImportedDC(#2020-01-01#))

            ' The time part is dropped here too, and only store 3 is marked although store 4 has a
            ' row for the same date. False clears the mark again.
            Cal.SetGiornoChisura(3, #2024-06-11 09:00#, True)
            Dim Closed = Function(IDPV As Integer) Cal.GetCalendarioPV(IDPV, 2024).Rows.Cast(Of DataRow).
                Where(Function(R) CBool(R("FLGiornoChiusura"))).Select(Function(R) CDate(R("Data"))).ToArray
            Assert.Equal({#2024-06-11#}, Closed(3))
            Assert.Empty(Closed(4))
            Cal.SetGiornoChisura(3, #2024-06-11#, False)
            Assert.Empty(Closed(3))
        End Using
    End Sub

End Class
