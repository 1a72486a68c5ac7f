' Reads countries from the Nazione table on top of AnagBase, optionally keeping a full copy in
' memory. With the cache on, the first ItemList call loads a DataTable that ItemList, GetItemID,
' GetDescrizione and GetSigla all reuse for the rest of the instance's life. With the cache off,
' each call queries the database through the helper and connection inherited from the base class.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Public Class Nazioni
    Inherits AnagBase

    Private ReadOnly _CacheEnabled As Boolean
    ''' <summary>
    ''' Filled lazily by the first call that needs it and never refreshed, so later database changes
    ''' are not seen by this instance.
    ''' </summary>
    Private _dtItems As DataTable = Nothing

    Public Overloads Function ItemList(Optional ByVal Fields() As String = Nothing,
                                       Optional ByVal Filter As String = Nothing,
                                       Optional ByVal Sort As String = Nothing,
                                       Optional ByVal PrimayKey() As String = Nothing,
                                       Optional ByVal DataTableName As String = Nothing) As DataTable

        ' When caching, only the first call's arguments shape the stored table; later calls get
        ' that same table back whatever they pass.
        If _CacheEnabled Then

            If _dtItems Is Nothing Then
                _dtItems = MyBase.ItemList(Fields, Filter, Sort, PrimayKey, DataTableName)
            End If

            Return _dtItems

        Else

            Return MyBase.ItemList(Fields, Filter, Sort, PrimayKey, DataTableName)

        End If
    End Function

    Public Function GetItemID(Sigla As String) As Int32

        If _CacheEnabled Then

            If _dtItems Is Nothing Then
                ' ItemList() with no arguments caches all rows and columns.
                _dtItems = ItemList()
            End If

            ' DataTable.Select filter with apostrophes doubled; the first matching row wins and -1
            ' means no match.
            Dim dr() As DataRow = _dtItems.Select(String.Format("{0} = '{1}'", "Sigla", Replace(Sigla, "'", "''")))
            If dr.Length = 0 Then
                Return -1
            Else
                Return dr(0)("IDNazione")
            End If

        Else

            Dim SqlCmd As String
            Dim ItemID As Object

            SqlCmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'",
                                   "IDNazione",
                                   "Nazione",
                                   "Sigla",
                                   Replace(Sigla, "'", "''"))

            ItemID = _MSSqlServer.ExecuteScalar(SqlCmd, _DBConn)
            ' A missing row and a null ID both give -1, matching the cached path.
            If ItemID Is Nothing OrElse IsDBNull(ItemID) Then
                Return -1
            Else
                Return ItemID
            End If

        End If
    End Function

    Public Function GetDescrizione(IDNazione As Int32) As String

        If _CacheEnabled Then

            If _dtItems Is Nothing Then
                _dtItems = ItemList()
            End If

            ' Rows.Find searches the table's primary key, so the cached table needs a key on
            ' IDNazione for this lookup.
            Dim dr As DataRow = _dtItems.Rows.Find(IDNazione)
            If dr Is Nothing Then
                Return String.Empty
            Else
                ' The cached path trims the description, while the query path below returns it as
                ' stored.
                Return dr("Descrizione").ToString.Trim
            End If

        Else

            Dim SqlCmd As String
            Dim Descrizione As Object

            SqlCmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}",
                                   "Descrizione",
                                   "Nazione",
                                   "IDNazione",
                                   IDNazione)

            Descrizione = _MSSqlServer.ExecuteScalar(SqlCmd, _DBConn)
            If Descrizione Is Nothing OrElse IsDBNull(Descrizione) Then
                Return String.Empty
            Else
                Return Descrizione.ToString
            End If

        End If
    End Function

    Public Function GetSigla(IDNazione As Int32) As String

        If _CacheEnabled Then

            If _dtItems Is Nothing Then
                _dtItems = ItemList()
            End If

            Dim dr As DataRow = _dtItems.Rows.Find(IDNazione)
            If dr Is Nothing Then
                Return String.Empty
            Else
                Return dr("Sigla").ToString.Trim
            End If

        Else

            Dim SqlCmd As String
            Dim Sigla As Object

            SqlCmd = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}",
                                   "Sigla",
                                   "Nazione",
                                   "IDNazione",
                                   IDNazione)

            Sigla = _MSSqlServer.ExecuteScalar(SqlCmd, _DBConn)
            If Sigla Is Nothing OrElse IsDBNull(Sigla) Then
                Return String.Empty
            Else
                Return Sigla.ToString
            End If

        End If
    End Function

#Region " IDisposable Support "

    ''' <summary>
    ''' CashEnabled defaults to True, so callers get caching unless they pass False.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams,
                   Lingua As Base.Enumerati.Lingua,
                   Optional CashEnabled As Boolean = True)
        MyBase.New(DBParams, "Nazione", "Nazione", {"IDNazione"})
        _CacheEnabled = CashEnabled
    End Sub

#End Region


End Class
