' Maintains Produttore records. Each record is carried in a Produttore structure holding a code, a
' description, address data, five blocks of referent contact fields, an image path, a flag and a
' note. GetItem reads one row of the Produttore table by ID. AddItem, UpdItem and DelItem call
' stored procedures and log their parameters once each call returns. GetItemID looks a record up
' by its code and, when MakeItem is True, creates one through AddItem, so it reuses the same
' insert path and receives the new ID from it. The TimeStampCol value kept in the structure is
' refreshed by AddItem and UpdItem and sent back by UpdItem and DelItem. CheckItem reports a
' duplicate code before a missing description.
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

Public Class Produttori
    Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Public Structures"
    ''' <summary>
    ''' After SetDefault every string field is String.Empty, never Nothing. GetItem fills them with
    ''' ToString, which also turns a database NULL into an empty string, so callers can use the
    ''' strings without a Nothing check once either has run.
    ''' </summary>
    Public Structure Produttore
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Indirizzo As String
        Public Citta As String
        Public CAP As String
        Public PartitaIVA As String
        ''' <summary>
        ''' Five referents, numbered 1 to 5, each with the same six fields: Nominativo, Titolo,
        ''' NumTelUff, NumTelCell, NumTelFax and IndEMail. Each of these 30 fields has its own
        ''' parameter in AddItem and UpdItem, its own column read in GetItem and its own line in
        ''' SetDefault. A new field must therefore be added in all four places.
        ''' </summary>
        Public Referente1_Nominativo As String
        Public Referente1_Titolo As String
        Public Referente1_NumTelUff As String
        Public Referente1_NumTelCell As String
        Public Referente1_NumTelFax As String
        Public Referente1_IndEMail As String
        Public Referente2_Nominativo As String
        Public Referente2_Titolo As String
        Public Referente2_NumTelUff As String
        Public Referente2_NumTelCell As String
        Public Referente2_NumTelFax As String
        Public Referente2_IndEMail As String
        Public Referente3_Nominativo As String
        Public Referente3_Titolo As String
        Public Referente3_NumTelUff As String
        Public Referente3_NumTelCell As String
        Public Referente3_NumTelFax As String
        Public Referente3_IndEMail As String
        Public Referente4_Nominativo As String
        Public Referente4_Titolo As String
        Public Referente4_NumTelUff As String
        Public Referente4_NumTelCell As String
        Public Referente4_NumTelFax As String
        Public Referente4_IndEMail As String
        Public Referente5_Nominativo As String
        Public Referente5_Titolo As String
        Public Referente5_NumTelUff As String
        Public Referente5_NumTelCell As String
        Public Referente5_NumTelFax As String
        Public Referente5_IndEMail As String
        Public PathImmagine As String
        ''' <summary>
        ''' Read straight from FLImgToEComm and sent as a Boolean. Besides ID and TimeStamp, it is
        ''' the only field that is not a String.
        ''' </summary>
        Public FLImgToEComm As Boolean
        Public Nota As String
        ''' <summary>
        ''' Holds the TimeStampCol value. UpdItem and DelItem send it back, and AddItem and UpdItem
        ''' replace it with the value the procedure returns.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' GetItem and GetItemID call this first. With ID -1 it is also the value GetItem returns
        ''' when no row matches, and the starting point of a record GetItemID creates.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.Indirizzo = String.Empty
            Me.Citta = String.Empty
            Me.CAP = String.Empty
            Me.PartitaIVA = String.Empty
            Me.Referente1_Nominativo = String.Empty
            Me.Referente1_Titolo = String.Empty
            Me.Referente1_NumTelUff = String.Empty
            Me.Referente1_NumTelCell = String.Empty
            Me.Referente1_NumTelFax = String.Empty
            Me.Referente1_IndEMail = String.Empty
            Me.Referente2_Nominativo = String.Empty
            Me.Referente2_Titolo = String.Empty
            Me.Referente2_NumTelUff = String.Empty
            Me.Referente2_NumTelCell = String.Empty
            Me.Referente2_NumTelFax = String.Empty
            Me.Referente2_IndEMail = String.Empty
            Me.Referente3_Nominativo = String.Empty
            Me.Referente3_Titolo = String.Empty
            Me.Referente3_NumTelUff = String.Empty
            Me.Referente3_NumTelCell = String.Empty
            Me.Referente3_NumTelFax = String.Empty
            Me.Referente3_IndEMail = String.Empty
            Me.Referente4_Nominativo = String.Empty
            Me.Referente4_Titolo = String.Empty
            Me.Referente4_NumTelUff = String.Empty
            Me.Referente4_NumTelCell = String.Empty
            Me.Referente4_NumTelFax = String.Empty
            Me.Referente4_IndEMail = String.Empty
            Me.Referente5_Nominativo = String.Empty
            Me.Referente5_Titolo = String.Empty
            Me.Referente5_NumTelUff = String.Empty
            Me.Referente5_NumTelCell = String.Empty
            Me.Referente5_NumTelFax = String.Empty
            Me.Referente5_IndEMail = String.Empty
            Me.PathImmagine = String.Empty
            Me.FLImgToEComm = False
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
        End Sub

    End Structure
#End Region

#Region "Public Enums"
    ''' <summary>
    ''' The values are explicit, 0 to 3, so each result keeps its number even if members are
    ''' reordered.
    ''' </summary>
    Public Enum Produttore_CheckItemResult
        OK = 0
        CodiceObbligatorio = 1
        CodiceNonUnivoco = 2
        DescrizioneObbligatoria = 3
    End Enum
#End Region

#Region "Public methods"
    Public Sub AddItem(ByRef Item As Produttore)
        ' The constructor names @TimeStampCol and @IDProduttore. After the call, their results are
        ' read back through TimeStampFieldValue and IDFieldValue.
        Dim sp As New SqlDBStoredProc("uspInsProduttore", _
                                      "@TimeStampCol", _
                                      "@IDProduttore")
        With sp
            ' There are 41 names, matched by position with the 41 values below. The order is not
            ' the structure's: PartitaIVA comes right after Descrizione, before Indirizzo, Citta
            ' and CAP. A new parameter must therefore go at the same index in both arrays, or
            ' values land in the wrong parameters.
            .ParamNames = New String() {"@Codice", _
                                        "@Descrizione", _
                                        "@PartitaIVA", _
                                        "@Indirizzo", _
                                        "@Citta", _
                                        "@CAP", _
                                        "@Referente1_Nominativo", _
                                        "@Referente1_Titolo", _
                                        "@Referente1_NumTelUff", _
                                        "@Referente1_NumTelCell", _
                                        "@Referente1_NumTelFax", _
                                        "@Referente1_IndEMail", _
                                        "@Referente2_Nominativo", _
                                        "@Referente2_Titolo", _
                                        "@Referente2_NumTelUff", _
                                        "@Referente2_NumTelCell", _
                                        "@Referente2_NumTelFax", _
                                        "@Referente2_IndEMail", _
                                        "@Referente3_Nominativo", _
                                        "@Referente3_Titolo", _
                                        "@Referente3_NumTelUff", _
                                        "@Referente3_NumTelCell", _
                                        "@Referente3_NumTelFax", _
                                        "@Referente3_IndEMail", _
                                        "@Referente4_Nominativo", _
                                        "@Referente4_Titolo", _
                                        "@Referente4_NumTelUff", _
                                        "@Referente4_NumTelCell", _
                                        "@Referente4_NumTelFax", _
                                        "@Referente4_IndEMail", _
                                        "@Referente5_Nominativo", _
                                        "@Referente5_Titolo", _
                                        "@Referente5_NumTelUff", _
                                        "@Referente5_NumTelCell", _
                                        "@Referente5_NumTelFax", _
                                        "@Referente5_IndEMail", _
                                        "@PathImmagine", _
                                        "FLImgToEComm", _
                                        "@Nota", _
                                        "@TimeStampCol", _
                                        "@IDProduttore"}
            ' The last two values, Nothing and -1, are placeholders for the returned timestamp and
            ' ID.
            .ParamValues = New Object() {Item.Codice, _
                                         Item.Descrizione, _
                                         Item.PartitaIVA, _
                                         Item.Indirizzo, _
                                         Item.Citta, _
                                         Item.CAP, _
                                         Item.Referente1_Nominativo, _
                                         Item.Referente1_Titolo, _
                                         Item.Referente1_NumTelUff, _
                                         Item.Referente1_NumTelCell, _
                                         Item.Referente1_NumTelFax, _
                                         Item.Referente1_IndEMail, _
                                         Item.Referente2_Nominativo, _
                                         Item.Referente2_Titolo, _
                                         Item.Referente2_NumTelUff, _
                                         Item.Referente2_NumTelCell, _
                                         Item.Referente2_NumTelFax, _
                                         Item.Referente2_IndEMail, _
                                         Item.Referente3_Nominativo, _
                                         Item.Referente3_Titolo, _
                                         Item.Referente3_NumTelUff, _
                                         Item.Referente3_NumTelCell, _
                                         Item.Referente3_NumTelFax, _
                                         Item.Referente3_IndEMail, _
                                         Item.Referente4_Nominativo, _
                                         Item.Referente4_Titolo, _
                                         Item.Referente4_NumTelUff, _
                                         Item.Referente4_NumTelCell, _
                                         Item.Referente4_NumTelFax, _
                                         Item.Referente4_IndEMail, _
                                         Item.Referente5_Nominativo, _
                                         Item.Referente5_Titolo, _
                                         Item.Referente5_NumTelUff, _
                                         Item.Referente5_NumTelCell, _
                                         Item.Referente5_NumTelFax, _
                                         Item.Referente5_IndEMail, _
                                         Item.PathImmagine, _
                                         Item.FLImgToEComm, _
                                         Item.Nota, _
                                         Nothing, _
                                         -1}
        End With
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' Item is ByRef because Produttore is a Structure. This is how GetItemID reads prod.ID
        ' after AddItem(prod); with ByVal only a copy would get the new ID and timestamp.
        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue

        ' Logged only after the procedure returns. An exception from ExecStoredProcedure skips
        ' both the log and the updates to Item, so Item keeps ID -1 and its old timestamp.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "Produttori AddItem", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub

    Public Sub UpdItem(ByRef Item As Produttore)
        ' Nothing in the third argument means no ID is read back; the ID here is input only.
        Dim sp As New SqlDBStoredProc("uspUpdProduttore", _
                                      "@TimeStampCol", _
                                      Nothing)
        With sp
            ' There are 42 names: @IDProduttore first, then the same 39 data fields in the same
            ' order as AddItem, then the original and the new timestamp.
            .ParamNames = New String() {"@IDProduttore", _
                                        "@Codice", _
                                        "@Descrizione", _
                                        "@PartitaIVA", _
                                        "@Indirizzo", _
                                        "@Citta", _
                                        "@CAP", _
                                        "@Referente1_Nominativo", _
                                        "@Referente1_Titolo", _
                                        "@Referente1_NumTelUff", _
                                        "@Referente1_NumTelCell", _
                                        "@Referente1_NumTelFax", _
                                        "@Referente1_IndEMail", _
                                        "@Referente2_Nominativo", _
                                        "@Referente2_Titolo", _
                                        "@Referente2_NumTelUff", _
                                        "@Referente2_NumTelCell", _
                                        "@Referente2_NumTelFax", _
                                        "@Referente2_IndEMail", _
                                        "@Referente3_Nominativo", _
                                        "@Referente3_Titolo", _
                                        "@Referente3_NumTelUff", _
                                        "@Referente3_NumTelCell", _
                                        "@Referente3_NumTelFax", _
                                        "@Referente3_IndEMail", _
                                        "@Referente4_Nominativo", _
                                        "@Referente4_Titolo", _
                                        "@Referente4_NumTelUff", _
                                        "@Referente4_NumTelCell", _
                                        "@Referente4_NumTelFax", _
                                        "@Referente4_IndEMail", _
                                        "@Referente5_Nominativo", _
                                        "@Referente5_Titolo", _
                                        "@Referente5_NumTelUff", _
                                        "@Referente5_NumTelCell", _
                                        "@Referente5_NumTelFax", _
                                        "@Referente5_IndEMail", _
                                        "@PathImmagine", _
                                        "FLImgToEComm", _
                                        "@Nota", _
                                        "@OriginalTimeStampCol", _
                                        "@TimeStampCol"}
            ' Item.TimeStamp is sent as @OriginalTimeStampCol. @TimeStampCol starts as Nothing,
            ' and the value returned for it replaces Item.TimeStamp after the call.
            .ParamValues = New Object() {Item.ID, _
                                         Item.Codice, _
                                         Item.Descrizione, _
                                         Item.PartitaIVA, _
                                         Item.Indirizzo, _
                                         Item.Citta, _
                                         Item.CAP, _
                                         Item.Referente1_Nominativo, _
                                         Item.Referente1_Titolo, _
                                         Item.Referente1_NumTelUff, _
                                         Item.Referente1_NumTelCell, _
                                         Item.Referente1_NumTelFax, _
                                         Item.Referente1_IndEMail, _
                                         Item.Referente2_Nominativo, _
                                         Item.Referente2_Titolo, _
                                         Item.Referente2_NumTelUff, _
                                         Item.Referente2_NumTelCell, _
                                         Item.Referente2_NumTelFax, _
                                         Item.Referente2_IndEMail, _
                                         Item.Referente3_Nominativo, _
                                         Item.Referente3_Titolo, _
                                         Item.Referente3_NumTelUff, _
                                         Item.Referente3_NumTelCell, _
                                         Item.Referente3_NumTelFax, _
                                         Item.Referente3_IndEMail, _
                                         Item.Referente4_Nominativo, _
                                         Item.Referente4_Titolo, _
                                         Item.Referente4_NumTelUff, _
                                         Item.Referente4_NumTelCell, _
                                         Item.Referente4_NumTelFax, _
                                         Item.Referente4_IndEMail, _
                                         Item.Referente5_Nominativo, _
                                         Item.Referente5_Titolo, _
                                         Item.Referente5_NumTelUff, _
                                         Item.Referente5_NumTelCell, _
                                         Item.Referente5_NumTelFax, _
                                         Item.Referente5_IndEMail, _
                                         Item.PathImmagine, _
                                         Item.FLImgToEComm, _
                                         Item.Nota, _
                                         Item.TimeStamp, _
                                         Nothing}
        End With
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' Keeping the returned value lets the next UpdItem or DelItem on this structure send the
        ' current timestamp, not the one it was read with.
        Item.TimeStamp = sp.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "Produttori UpdItem", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub

    Public Sub DelItem(ByRef Item As Produttore)
        ' Nothing for both names, because DelItem reads no value back.
        Dim sp As New SqlDBStoredProc("uspDelProduttore", _
                                      Nothing, _
                                      Nothing)
        With sp
            .ParamNames = New String() {"@IDProduttore", _
                                        "@TimeStampCol"}
            ' Needs the ID and the timestamp of the row as last read or saved. After the call,
            ' Item still holds both.
            .ParamValues = New Object() {Item.ID, _
                                         Item.TimeStamp}
        End With
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "Produttori DelItem", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub

    Public Function GetItem(ByVal IDProduttore As Integer) As Produttore
        Dim Item As Produttore
        Item.SetDefault()

        ' Reads the Produttore table itself. IDProduttore is an Integer, so it formats as digits;
        ' for example, 7 gives WHERE IDProduttore = 7.
        Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "Produttore", "IDProduttore", IDProduttore)
        Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(sql, _DBConn, CommandBehavior.SingleResult, 360)
        ' Only the first row is read. With no row, Item keeps its SetDefault values and ID -1.
        If dr.Read Then
            With Item
                .ID = dr("IDProduttore")
                .Codice = dr("Codice").ToString
                .Descrizione = dr("Descrizione").ToString
                ' Only PartitaIVA is trimmed on read; " AB12 " comes back as "AB12", while every
                ' other string keeps its spaces.
                .PartitaIVA = dr("PartitaIVA").ToString.Trim
                .Indirizzo = dr("Indirizzo").ToString
                .Citta = dr("Citta").ToString
                .CAP = dr("CAP").ToString
                .Referente1_Nominativo = dr("Referente1_Nominativo").ToString
                .Referente1_Titolo = dr("Referente1_Titolo").ToString
                .Referente1_NumTelUff = dr("Referente1_NumTelUff").ToString
                .Referente1_NumTelCell = dr("Referente1_NumTelCell").ToString
                .Referente1_NumTelFax = dr("Referente1_NumTelFax").ToString
                .Referente1_IndEMail = dr("Referente1_IndEMail").ToString
                .Referente2_Nominativo = dr("Referente2_Nominativo").ToString
                .Referente2_Titolo = dr("Referente2_Titolo").ToString
                .Referente2_NumTelUff = dr("Referente2_NumTelUff").ToString
                .Referente2_NumTelCell = dr("Referente2_NumTelCell").ToString
                .Referente2_NumTelFax = dr("Referente2_NumTelFax").ToString
                .Referente2_IndEMail = dr("Referente2_IndEMail").ToString
                .Referente3_Nominativo = dr("Referente3_Nominativo").ToString
                .Referente3_Titolo = dr("Referente3_Titolo").ToString
                .Referente3_NumTelUff = dr("Referente3_NumTelUff").ToString
                .Referente3_NumTelCell = dr("Referente3_NumTelCell").ToString
                .Referente3_NumTelFax = dr("Referente3_NumTelFax").ToString
                .Referente3_IndEMail = dr("Referente3_IndEMail").ToString
                .Referente4_Nominativo = dr("Referente4_Nominativo").ToString
                .Referente4_Titolo = dr("Referente4_Titolo").ToString
                .Referente4_NumTelUff = dr("Referente4_NumTelUff").ToString
                .Referente4_NumTelCell = dr("Referente4_NumTelCell").ToString
                .Referente4_NumTelFax = dr("Referente4_NumTelFax").ToString
                .Referente4_IndEMail = dr("Referente4_IndEMail").ToString
                .Referente5_Nominativo = dr("Referente5_Nominativo").ToString
                .Referente5_Titolo = dr("Referente5_Titolo").ToString
                .Referente5_NumTelUff = dr("Referente5_NumTelUff").ToString
                .Referente5_NumTelCell = dr("Referente5_NumTelCell").ToString
                .Referente5_NumTelFax = dr("Referente5_NumTelFax").ToString
                .Referente5_IndEMail = dr("Referente5_IndEMail").ToString
                .PathImmagine = dr("PathImmagine").ToString
                .FLImgToEComm = dr("FLImgToEComm")
                .Nota = dr("Nota").ToString
                .TimeStamp = dr("TimeStampCol")
            End With
        End If
        ' Closing the reader here frees _DBConn for the next command on it, such as the insert
        ' GetItemID may run after a lookup.
        dr.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Returns the ID of the record whose code matches Codice. It returns -1 when none exists and
    ''' MakeItem is False, and the new record's ID when MakeItem is True.
    ''' </summary>
    Public Function GetItemID(ByVal Codice As String, _
                              ByVal MakeItem As Boolean) As Integer

        ' Single quotes are doubled so the code stays one string literal; for example, AB'1
        ' becomes AB''1. The lookup and a record created below both use the trimmed Codice.
        Dim sql As String = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", _
            "IDProduttore", "Produttore", "Codice", Codice.Replace("'", "''").Trim)
        ' A Nothing result is taken as no match and leaves IDProduttore at -1.
        Dim ItemID As Object = _MSSqlServer.ExecuteScalar(sql, _DBConn)
        Dim IDProduttore As Integer = -1
        If Not (ItemID Is Nothing) Then
            IDProduttore = CType(ItemID, Integer)
        End If
        ' -1 is the not-found value, so a record is created only after a failed lookup and only
        ' with MakeItem True.
        If IDProduttore = -1 Then
            If MakeItem Then
                ' The new record gets the SetDefault values and a description built from Codice as
                ' passed; for example, P01 gives Descrizione "Produttore P01". AddItem then sets
                ' prod.ID through its ByRef parameter. CheckItem is not called on this path.
                Dim prod As New Produttore
                prod.SetDefault()
                prod.Codice = Codice.Trim
                prod.Descrizione = "Produttore " & Codice
                AddItem(prod)
                IDProduttore = prod.ID
            End If
        End If

        Return IDProduttore
    End Function

    ''' <summary>
    ''' Returns at the first failed rule, so a record with both a duplicate code and no description
    ''' reports only CodiceNonUnivoco.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Produttore) As Produttore_CheckItemResult
        CheckItem = Produttore_CheckItemResult.OK
        ' CheckUniqueItemCod gets the code together with the item's own ID, and a False result
        ' gives CodiceNonUnivoco.
        If Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
            Return Produttore_CheckItemResult.CodiceNonUnivoco
        End If
        ' IsNullOrEmpty fails Nothing and "", while a description made only of spaces passes.
        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return Produttore_CheckItemResult.DescrizioneObbligatoria
        End If
    End Function
#End Region

#Region "Constructor"
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' Table and view are both Produttore, with IDProduttore as the ID column and Codice as the
        ' code column. GetItem and GetItemID use the same names in their SQL.
        MyBase.New(DBParams, "Produttore", "Produttore", _
                   "IDProduttore", "Codice", {"IDProduttore"})
    End Sub
#End Region

End Class
