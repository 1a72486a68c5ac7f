Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>
''' Localized texts (LocStrings) and descriptions of coded values (InfoComuni), one language at a time.
''' </summary>
Public Class TestiTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' Both tests share the fixture's database; they write to different tables, LocStrings and
    ''' InfoComuni, so their rows do not meet.
    ''' </summary>
    Private ReadOnly _DB As StandInFixture

    Public Sub New(DB As StandInFixture)
        _DB = DB
    End Sub

    ''' <summary>
    ''' The language goes in as a Short to match CodLingua; Testo is stored raw, markers included.
    ''' </summary>
    Private Sub AddText(L As Lingua, Codice As Long, Testo As String)
        _DB.Exec("INSERT INTO LocStrings (CodLingua, Codice, Testo) VALUES (@P0, @P1, @P2)", CShort(L), Codice, Testo)
    End Sub

    Private Sub AddInfo(L As Lingua, CodTipo As Short, Codice As Short, Descrizione As String)
        _DB.Exec("INSERT INTO InfoComuni (CodLingua, CodTipo, Codice, Descrizione) VALUES (@P0, @P1, @P2, @P3)", CShort(L), CodTipo, Codice, Descrizione)
    End Sub

    <Fact>
    Public Sub GivesTheTextsOfOneLanguage()
        ' Stored <CRLF> markers come back as vbCrLf, or as the separator passed to GetText.
        AddText(Lingua.ITALIANO, 1001, "Riga uno<CRLF>Riga due")
        ' After the markers are replaced the text is trimmed, so "<CRLF> Titolo <CRLF>" gives
        ' "Titolo".
        AddText(Lingua.ITALIANO, 1002, "<CRLF> Titolo <CRLF>")
        AddText(Lingua.INGLESE, 1001, "Line one")
        Using It As New LocStrings(_DB.DBParams, Lingua.ITALIANO), En As New LocStrings(_DB.DBParams, Lingua.INGLESE)
            Assert.Equal("Riga uno" & vbCrLf & "Riga due", It.GetText(1001))
            Assert.Equal("Riga uno / Riga due", It.GetText(1001, " / "))
            Assert.Equal("Titolo", It.GetText(1002))
            Assert.Equal("Line one", En.GetText(1001))
            ' A code present only in another language, or not at all, gives an empty string.
            Assert.Equal(String.Empty, En.GetText(1002))
            Assert.Equal(String.Empty, It.GetText(9999))

            ' Texts are read once per instance: one added after construction shows only in a new
            ' LocStrings.
            AddText(Lingua.ITALIANO, 1003, "Aggiunto dopo")
            Assert.Equal(String.Empty, It.GetText(1003))
        End Using
        Using It As New LocStrings(_DB.DBParams, Lingua.ITALIANO)
            Assert.Equal("Aggiunto dopo", It.GetText(1003))
        End Using
    End Sub

    <Fact>
    Public Sub GivesTheDescriptionsOfOneLanguage()
        AddInfo(Lingua.ITALIANO, 1, 1, "Uno ")
        AddInfo(Lingua.ITALIANO, 1, 2, "Due")
        AddInfo(Lingua.ITALIANO, 2, 1, "Altro tipo")
        AddInfo(Lingua.INGLESE, 1, 1, "One")
        Using It As New InfoComuni(_DB.DBParams, Lingua.ITALIANO), En As New InfoComuni(_DB.DBParams, Lingua.INGLESE)
            ' Filter and sort work on the in-memory rows of the instance's language; Codice DESC
            ' puts "Due" before "Uno ", which keeps its trailing space here.
            Dim DT = It.OnMemoryItemList("CodTipo = 1", "Codice DESC")
            Assert.Equal({"Due", "Uno "}, DT.Rows.Cast(Of DataRow).Select(Function(R) R("Descrizione").ToString))
            Assert.Equal(3, It.OnMemoryItemList().Rows.Count)
            ' Deleting from the returned table leaves the held rows intact: the next list still
            ' has 2.
            DT.Rows(0).Delete()
            Assert.Equal(2, It.OnMemoryItemList("CodTipo = 1").Rows.Count)

            ' The description is trimmed ("Uno " gives "Uno"); an unknown type and code pair gives
            ' an empty string.
            Assert.Equal("Uno", It.GetOnMemoryItemDescr(1, 1))
            Assert.Equal("Altro tipo", It.GetOnMemoryItemDescr(2, 1))
            Assert.Equal("One", En.GetOnMemoryItemDescr(1, 1))
            Assert.Equal(String.Empty, It.GetOnMemoryItemDescr(2, 2))

            _DB.Exec("UPDATE InfoComuni SET Descrizione = @P0 WHERE CodLingua = @P1 AND CodTipo = 1 AND Codice = 2", "Due nuovo", CShort(Lingua.ITALIANO))
            ' GetItemDescr reads the database and sees the update, while GetOnMemoryItemDescr
            ' keeps the value loaded earlier.
            Assert.Equal("Due nuovo", It.GetItemDescr(1, 2))
            Assert.Equal("Due", It.GetOnMemoryItemDescr(1, 2))
            Assert.Equal("One", En.GetItemDescr(1, 1))
            Assert.Equal(String.Empty, It.GetItemDescr(3, 3))
        End Using
    End Sub

End Class
