' Two classes load the common-info rows once in their constructors and answer later lookups from
' that in-memory list. InfoComuniCached keeps rows of every language and takes the language on
' each call. InfoComuniCachedLocalized keeps only the language fixed at construction, so its
' methods take no language. In both classes, GetCollection builds on GetItems, and GetItemDescr
' searches the list directly.
Imports Sydadex.Base.Collections.Extensions
Imports Sydadex.Base.Enumerati
Imports Sydadex.Base.Objects.Anags
Imports Sydadex.Base.Objects.Filters
Imports Sydadex.DB.SqlServer

Public Class InfoComuniCached
    ''' <summary>
    ''' The constructor fills this once; later database changes are not seen by this instance.
    ''' </summary>
    Dim _Items As List(Of InfoComune) = Nothing
    Public Function GetItems(Lingua As Lingua, CodTipo As Short, Optional Ordinamento As InfoComuni_Ordinameno = InfoComuni_Ordinameno.sValore, Optional CodiciInclusi() As String = Nothing, Optional CodiciEsclusi() As Integer = Nothing) As List(Of InfoComune)
        Return _Items.GetItemsSubSet(Lingua, CodTipo, Ordinamento, CodiciInclusi, CodiciEsclusi)
    End Function
    Public Function GetCollection(Lingua As Lingua, CodTipo As Short, Optional Ordinamento As InfoComuni_Ordinameno = InfoComuni_Ordinameno.sValore) As ObjectModel.Collection(Of KeyValuePair(Of Integer, String))
        Dim id As New ObjectModel.Collection(Of KeyValuePair(Of Integer, String))
        Dim items As List(Of InfoComune) = GetItems(Lingua, CodTipo, Ordinamento, Nothing, Nothing)
        ' Each row becomes a pair with Codice as key and Descrizione as value, in GetItems order.
        ' When nothing matches, an empty collection is returned, not Nothing.
        If (items IsNot Nothing) AndAlso (items.Count > 0) Then items.ForEach(Sub(x) id.Add(New KeyValuePair(Of Integer, String)(x.Codice, x.Descrizione)))
        Return id
    End Function
    Public Function GetItemDescr(Lingua As Lingua, CodTipo As Short, Codice As Integer) As String
        ' All three keys must match. If several rows share them, the first in list order wins, and
        ' no match yields String.Empty.
        Dim item As InfoComune = _Items.FirstOrDefault(Function(x) x.CodLingua = Lingua AndAlso x.CodTipo = CodTipo AndAlso x.Codice = Codice)
        If item IsNot Nothing Then Return item.Descrizione
        Return String.Empty
    End Function
    Public Sub New(DBParams As SqlServerRepository.DBParams)
        ' tutte le lingue
        Dim DB As New InfoComuni(DBParams)
        _Items = DB.GetItems(Nothing, Nothing)
    End Sub
End Class

Public Class InfoComuniCachedLocalized
    Dim _Items As List(Of InfoComune) = Nothing
    Public Function GetItems(CodTipo As Short, Optional Ordinamento As InfoComuni_Ordinameno = InfoComuni_Ordinameno.sValore, Optional CodiciInclusi() As Integer = Nothing, Optional CodiciEsclusi() As Integer = Nothing) As List(Of InfoComune)
        Return _Items.GetItemsSubSet(CodTipo, Ordinamento, CodiciInclusi, CodiciEsclusi)
    End Function
    Public Function GetCollection(CodTipo As Short, Optional Ordinamento As InfoComuni_Ordinameno = InfoComuni_Ordinameno.sValore) As ObjectModel.Collection(Of KeyValuePair(Of Integer, String))
        Dim id As New ObjectModel.Collection(Of KeyValuePair(Of Integer, String))
        Dim items As List(Of InfoComune) = GetItems(CodTipo, Ordinamento, Nothing, Nothing)
        If (items IsNot Nothing) AndAlso (items.Count > 0) Then items.ForEach(Sub(x) id.Add(New KeyValuePair(Of Integer, String)(x.Codice, x.Descrizione)))
        Return id
    End Function
    Public Function GetItemDescr(CodTipo As Short, Codice As Integer) As String
        ' Language was filtered at load time, so only type and code are compared here.
        Dim item As InfoComune = _Items.FirstOrDefault(Function(x) x.CodTipo = CodTipo AndAlso x.Codice = Codice)
        If item IsNot Nothing Then Return item.Descrizione
        Return String.Empty
    End Function
    Public Sub New(DBParams As SqlServerRepository.DBParams, Lingua As Lingua)
        ' filtriamo la lingua
        Dim DB As New InfoComuni(DBParams)
        ' A different language needs a new instance.
        _Items = DB.GetItems(New InfoComuniListFilter() With {.Lingua = Lingua}, Nothing)
    End Sub
End Class
