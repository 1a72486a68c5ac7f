' Binds the store repository to table PuntoVendita, view viewPuntoVendita, key IDPV and code
' column Codice.
Partial Public Class PuntiVendita
    Inherits AnagBaseItemWithIntIDAndStrCode

    Public Sub New(ByVal DBParams As DB.SqlServer.MSSqlServer.DBParams)

        MyBase.New(DBParams, "PuntoVendita", "viewPuntoVendita", "IDPV", "Codice", New String() {"IDPV"})

    End Sub


End Class
