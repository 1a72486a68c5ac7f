' Supplies the inherited base logic with the PrioritaOrdini table and its IDPrioritaOrdini and
' Codice columns.
Imports Sydadex.DB.SqlServer

Public Class PrioritaOrdini
    Inherits AnagBaseItemWithIntIDAndIntCode

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, "PrioritaOrdini", "PrioritaOrdini", "IDPrioritaOrdini", "Codice", Nothing)
    End Sub

End Class
