' Reads unit-of-measure rows from the SQL Server table UnitaMisura, using the _MSSqlServer helper
' and _DBConn connection that every query here shares. The nested structure holds one row, GetItem
' fills it, and the other lookups return a single scalar each: an ID found by Sigla, the ID
' flagged as default, or a packaging flag. Every lookup that finds no row gives a fixed fallback
' rather than an error.
Imports Sydadex.DB.SqlServer.MSSqlServer

Public Class UnitaMisura

    Inherits Sydadex.Anag.AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Holds one table row. The Boolean fields are read from the FL-prefixed columns, and TimeStamp
    ''' keeps the raw TimeStampCol value.
    ''' </summary>
    Public Structure UnitaMisura
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Sigla As String
        Public SiglaUMRif As String
        Public CoefConvUMRif As Decimal
        Public Imballo As Boolean
        Public UMVendCorpo As Boolean
        Public UMVendPeso As Boolean
        Public UMVendLun As Boolean
        Public UMVendVol As Boolean
        Public Predefinito As Boolean
        Public TimeStamp As Object

        ''' <summary>
        ''' ID -1 is the "not found" value that the lookups also return.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.Sigla = String.Empty
            Me.SiglaUMRif = String.Empty
            ' A coefficient of 1 leaves quantities unchanged: 5 units times 1 is still 5.
            Me.CoefConvUMRif = 1
            Me.Imballo = False
            Me.UMVendCorpo = False
            Me.UMVendPeso = False
            Me.UMVendLun = False
            Me.UMVendVol = False
            Me.Predefinito = False
            Me.TimeStamp = Nothing
        End Sub
    End Structure

    Public Function GetItemIDBySigla(Sigla As String) As Integer
        Dim ret As Object

        ' Single quotes are doubled, so O'K becomes 'O''K', and a Nothing Sigla searches for an
        ' empty string. When several rows share a Sigla, ExecuteScalar yields the first row's ID.
        ret = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'",
                                                       "IDUnitaMisura",
                                                       "UnitaMisura",
                                                       "Sigla",
                                                       If(Sigla, String.Empty).Replace("'", "''")),
                                         _DBConn)

        ' A missing row gives -1, matching SetDefault.
        If ret IsNot Nothing Then Return CInt(ret)

        Return -1
    End Function

    Public Function GetDefaultItemID() As Integer
        Dim ret As Object

        ' Only rows with FLDefault = 1 match. If more than one is flagged, the first row returned
        ' wins.
        ret = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = 1",
                                                       "IDUnitaMisura",
                                                       "UnitaMisura",
                                                       "FLDefault"),
                                         _DBConn)

        If ret IsNot Nothing Then Return CInt(ret)

        Return -1
    End Function

    Public Function GetItem(IDUnitaMisura As Integer) As UnitaMisura
        Dim dr As SqlClient.SqlDataReader

        ' The ID is an Integer, so it is formatted into the SQL without quotes.
        dr = _MSSqlServer.ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                                                      "UnitaMisura",
                                                      "IDUnitaMisura",
                                                      IDUnitaMisura),
                                        _DBConn,
                                        CommandBehavior.SingleResult,
                                        360)

        Dim ret As UnitaMisura = Nothing

        ' Defaulting first means a missing row returns a structure whose ID is -1.
        ret.SetDefault()

        Try
            If dr.Read Then
                With ret
                    .ID = CInt(dr("IDUnitaMisura"))
                    ' A NULL text column becomes an empty string through DBNull.ToString.
                    .Codice = dr("Codice").ToString
                    .Descrizione = dr("Descrizione").ToString
                    .Sigla = dr("Sigla").ToString
                    .SiglaUMRif = dr("SiglaUMRif").ToString
                    .CoefConvUMRif = CDec(dr("CoefConvUMRif"))
                    .Imballo = CBool(dr("FLImballo"))
                    .UMVendCorpo = CBool(dr("FLUMVendCorpo"))
                    .UMVendPeso = CBool(dr("FLUMVendPeso"))
                    .UMVendLun = CBool(dr("FLUMVendLun"))
                    .UMVendVol = CBool(dr("FLUMVendVol"))
                    .Predefinito = CBool(dr("FLDefault"))
                    .TimeStamp = dr("TimeStampCol")
                End With
            End If
        Finally
            ' The reader is closed even when a cast above throws.
            dr.Close()
        End Try

        Return ret
    End Function

    Public Function IsImballo(IDUnitaMisura As Integer) As Boolean
        Dim ret As Object

        ret = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}",
                                                       "FLImballo",
                                                       "UnitaMisura",
                                                       "IDUnitaMisura",
                                                       IDUnitaMisura),
                                         _DBConn)

        ' A missing row or a NULL flag both yield False.
        If ret IsNot Nothing AndAlso IsDBNull(ret) = False Then
            Return CBool(ret)
        End If

        Return False
    End Function

    Public Sub New(DBParams As DBParams)
        ' Passes the table name, the key column IDUnitaMisura and the code column Codice to the
        ' base class.
        MyBase.New(DBParams, "UnitaMisura", "UnitaMisura", "IDUnitaMisura", "Codice", New String() {"IDUnitaMisura"})
    End Sub

End Class
