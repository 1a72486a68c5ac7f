' Reads, creates, updates, deletes and validates rows of the Fornitore table through the Fornitore
' structure, which holds one row's columns in memory. GetItem fills the structure from a SELECT.
' AddItem and UpdItem send every field to stored procedures and write the returned ID and
' TimeStamp back into the caller's structure, while DelItem sends only the ID and TimeStamp. The
' expected order is GetItem or SetDefault, then CheckItem, then AddItem or UpdItem, keeping the
' same structure between calls so its TimeStamp stays current. All methods share _MSSqlServer and
' _DBConn, and the lookup helpers can call AddItem to create a missing row on demand.
Imports Sydadex.Base
Imports Sydadex.Shared
Imports CrSharedServerDB = Sydadex.DB.SqlServer
Imports CrSharedServerDBInsUpd = Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.SqlClient

''' <summary>
''' Data access for the Fornitore table; the constructor hands the table, view, ID column and code
''' column names to AnagBaseItemWithIntIDAndStrCode, and every method below runs its SQL through
''' _MSSqlServer on _DBConn.
''' </summary>
Public Class Fornitori : Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Check Functions"
  ''' <summary>
  ''' Returns True when no other Fornitore row has the same PartitaIVA. The value is trimmed and its
  ''' single quotes are doubled before it goes into the literal. ItemID -1 means an unsaved row, so
  ''' every row counts, while any other ID excludes that row so an item being edited does not clash
  ''' with itself. Example: PartitaIVA " 01'23 " and ItemID 5 give SELECT COUNT(*) FROM Fornitore
  ''' WHERE PartitaIVA = '01''23' AND IDFornitore &lt;&gt; 5.
  ''' </summary>
  Private Function ControllaPartitaIVAUnivoca(PartitaIVA As String, ItemID As Integer) As Boolean
    Dim query As String = _
      "SELECT COUNT(*) FROM {0} " & _
      "WHERE {1} = '{2}'" & _
      "{3}"
    query = String.Format(query, _
      "Fornitore", "PartitaIVA", PartitaIVA.Trim.Replace("'", "''"), If(ItemID = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDFornitore", ItemID)))
    ' COUNT(*) without GROUP BY yields exactly one row, so the scalar is cast straight to Integer;
    ' a count of zero means the value is unique.
    Return CType(_MSSqlServer.ExecuteScalar(query, _DBConn), Integer) = 0
  End Function

  ''' <summary>
  ''' Same check as ControllaPartitaIVAUnivoca, applied to CodiceFiscale: the value is trimmed, its
  ''' quotes are doubled, and the row with ItemID is excluded unless ItemID is -1.
  ''' </summary>
  Private Function ControllaCodiceFiscaleUnivoco(CodiceFiscale As String, ItemID As Integer) As Boolean
    Dim query As String = _
      "SELECT COUNT(*) FROM {0} " & _
      "WHERE {1} = '{2}'" & _
      "{3}"
    query = String.Format(query, _
      "Fornitore", "CodiceFiscale", CodiceFiscale.Trim.Replace("'", "''"), If(ItemID = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDFornitore", ItemID)))
    Return CType(_MSSqlServer.ExecuteScalar(query, _DBConn), Integer) = 0
  End Function
#End Region

#Region "Classes"
  ''' <summary>
  ''' One Fornitore row held in memory. The structure is a value type, so AddItem and UpdItem take
  ''' it ByRef; otherwise the ID and TimeStamp they set would not reach the caller's copy. ID -1
  ''' marks a row not yet inserted.
  ''' </summary>
  Public Structure Fornitore
    Public ID As Integer
    Public CodPriorita As Byte
    Public Descrizione As String
    Public RagioneSociale As String
    Public Codice As String
    Public Indirizzo As String
    Public Citta As String
    Public Provincia As String
    Public CAP As String
    Public IndirizzoMail As String
    Public Telefono1 As String
    Public Telefono2 As String
    Public PartitaIVA As String
    Public CodiceFiscale As String
    Public CodTipoFileAnag As Enumerati.Fornitore_TipoFileAnagArt
    Public CodTipoFileDoc As Enumerati.Fornitore_TipoFileDoc
    Public CodTipoFileOrdini As Enumerati.Fornitore_TipoFileOrdini
    Public PathFileAnag As String
    Public PathFileDoc As String
    Public PathFileOrdini As String
    Public FileAnag As String
    Public FileDoc As String
    Public FileOrdini As String
    Public DataImportAnag As Date
    Public FLVarArtInfo() As Byte
    Public IDUnitaMisuraAcq As Integer
    Public FLPrezziCartone As Boolean
    Public IDSchemaPagForn As Integer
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
    Public Nota As String
    Public CC_Banca As String
    Public CC_Filiale As String
    Public CC_FilialeIndirizzo As String
    Public CC_IBAN As String
    Public IsCeDi As Boolean
    Public DocAcqNumAuto As Boolean
    Public DocAcqDataMovMerceNow As Boolean
    Public IsEstero As Boolean
    Public IsTabacchi As Boolean
    ''' <summary>
    ''' Declared as Object because it holds whatever the reader or the stored procedures return for
    ''' TimeStampCol; it stays Nothing until the row is read or inserted, and UpdItem and DelItem
    ''' send it back.
    ''' </summary>
    Public TimeStamp As Object
    ''' <summary>
    ''' Puts every field into the state of an unsaved row: ID, IDUnitaMisuraAcq and IDSchemaPagForn
    ''' at -1, strings empty, flags False, enum fields at their zero value and TimeStamp Nothing.
    ''' New Fornitore alone leaves the strings as Nothing, which would make CheckItem's Trim calls
    ''' on PartitaIVA and CodiceFiscale throw, so callers run this before filling in fields.
    ''' </summary>
    Public Sub SetDefault()
      Me.ID = -1
      Me.CodPriorita = 0
      Me.Descrizione = String.Empty
      Me.RagioneSociale = String.Empty
      Me.Codice = String.Empty
      Me.Indirizzo = String.Empty
      Me.Citta = String.Empty
      Me.CAP = String.Empty
      Me.Provincia = String.Empty
      Me.IndirizzoMail = String.Empty
      Me.Telefono1 = String.Empty
      Me.Telefono2 = String.Empty
      Me.PartitaIVA = String.Empty
      Me.CodiceFiscale = String.Empty
      ' Assigning Nothing to an enum field gives it the zero value of the enum.
      Me.CodTipoFileAnag = Nothing
      Me.CodTipoFileDoc = Nothing
      Me.CodTipoFileOrdini = Nothing
      Me.PathFileAnag = String.Empty
      Me.PathFileDoc = String.Empty
      Me.PathFileOrdini = String.Empty
      Me.FileAnag = String.Empty
      Me.FileDoc = String.Empty
      Me.FileOrdini = String.Empty
      Me.DataImportAnag = #1/1/1900#
      Me.IDUnitaMisuraAcq = -1
      Me.FLPrezziCartone = False
      ' An empty array rather than Nothing, matching what GetItem produces for a NULL column, so
      ' AddItem and UpdItem send a zero-length value.
      Me.FLVarArtInfo = New Byte() {}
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
      Me.IDSchemaPagForn = -1
      Me.Nota = String.Empty
      Me.CC_Banca = String.Empty
      Me.CC_Filiale = String.Empty
      Me.CC_FilialeIndirizzo = String.Empty
      Me.CC_IBAN = String.Empty
      Me.IsCeDi = False
      Me.DocAcqNumAuto = False
      Me.DocAcqDataMovMerceNow = False
      Me.IsEstero = False
      Me.IsTabacchi = False
      Me.TimeStamp = Nothing
    End Sub
  End Structure
#End Region

#Region "Item Functions"
  ''' <summary>
  ''' Loads the row whose IDFornitore matches into a new structure. When no row matches, the result
  ''' is the SetDefault state with ID -1, so callers test ID to detect a miss. String columns go
  ''' through ToString, which turns NULL into an empty string. Numeric, date, flag and enum columns
  ''' are cast directly, so a NULL in one of them throws during the cast; the reader is closed
  ''' either way.
  ''' </summary>
  Public Function GetItem(ByVal IDFornitore As Integer) As Fornitore
    Dim query As String = _
    "SELECT * " & _
    "FROM {0} " & _
    "WHERE {1} = {2}"
    query = String.Format(query, "Fornitore", "IDFornitore", IDFornitore)
    ' CommandBehavior.SingleResult limits the reader to the first result set, and only the first
    ' row of that set is read below.
    Dim Reader As SqlDataReader = _MSSqlServer.ExecuteReader(query, _DBConn, CommandBehavior.SingleResult, 360)
    Dim Item As New Fornitore
    ' Defaults are set before reading so that a missing row still yields a fully initialised
    ' structure.
    Item.SetDefault()
    Try
      If Reader.Read Then
        With Item
          .ID = CType(Reader("IDFornitore"), Integer)
          .CodPriorita = CType(Reader("CodPriorita"), Byte)
          .Descrizione = Reader("Descrizione").ToString
          .RagioneSociale = Reader("RagioneSociale").ToString
          .Codice = Reader("Codice").ToString
          .Indirizzo = Reader("Indirizzo").ToString
          .Citta = Reader("Citta").ToString
          .CAP = Reader("CAP").ToString
          .Provincia = Reader("Provincia").ToString
          .IndirizzoMail = Reader("IndirizzoMail").ToString
          .Telefono1 = Reader("Telefono1").ToString
          .Telefono2 = Reader("Telefono2").ToString
          .PartitaIVA = Reader("PartitaIVA").ToString
          .CodiceFiscale = Reader("CodiceFiscale").ToString
          ' The enum columns are read as Short and then cast to the enum, so each column must hold
          ' a value convertible to Short; AddItem and UpdItem write them back as decimal strings.
          .CodTipoFileAnag = CType(CShort(Reader("CodTipoFileAnag")), Enumerati.Fornitore_TipoFileAnagArt)
          .CodTipoFileDoc = CType(CShort(Reader("CodTipoFileDoc")), Enumerati.Fornitore_TipoFileDoc)
          .CodTipoFileOrdini = CType(CShort(Reader("CodTipoFileOrdini")), Enumerati.Fornitore_TipoFileOrdini)
          .PathFileAnag = Reader("PathFileAnag").ToString
          .PathFileDoc = Reader("PathFileDoc").ToString
          .PathFileOrdini = Reader("PathFileOrdini").ToString
          .FileAnag = Reader("FileAnag").ToString
          .FileDoc = Reader("FileDoc").ToString
          .FileOrdini = Reader("FileOrdini").ToString
          .DataImportAnag = CType(Reader("DataImportAnag"), Date)
          .IDUnitaMisuraAcq = CType(Reader("IDUnitaMisuraAcq"), Integer)
          .FLPrezziCartone = CType(Reader("FLPrezziCartone"), Boolean)
          ' A NULL FLVarArtInfo is read as an empty array.
          .FLVarArtInfo = If(IsDBNull(Reader("FLVarArtInfo")), New Byte() {}, CType(Reader("FLVarArtInfo"), Byte()))
          .IDSchemaPagForn = CType(Reader("IDSchemaPagForn"), Integer)
          .Referente1_Nominativo = Reader("Referente1_Nominativo").ToString
          .Referente1_Titolo = Reader("Referente1_Titolo").ToString
          .Referente1_NumTelUff = Reader("Referente1_NumTelUff").ToString
          .Referente1_NumTelCell = Reader("Referente1_NumTelCell").ToString
          .Referente1_NumTelFax = Reader("Referente1_NumTelFax").ToString
          .Referente1_IndEMail = Reader("Referente1_IndEMail").ToString
          .Referente2_Nominativo = Reader("Referente2_Nominativo").ToString
          .Referente2_Titolo = Reader("Referente2_Titolo").ToString
          .Referente2_NumTelUff = Reader("Referente2_NumTelUff").ToString
          .Referente2_NumTelCell = Reader("Referente2_NumTelCell").ToString
          .Referente2_NumTelFax = Reader("Referente2_NumTelFax").ToString
          .Referente2_IndEMail = Reader("Referente2_IndEMail").ToString
          .Referente3_Nominativo = Reader("Referente3_Nominativo").ToString
          .Referente3_Titolo = Reader("Referente3_Titolo").ToString
          .Referente3_NumTelUff = Reader("Referente3_NumTelUff").ToString
          .Referente3_NumTelCell = Reader("Referente3_NumTelCell").ToString
          .Referente3_NumTelFax = Reader("Referente3_NumTelFax").ToString
          .Referente3_IndEMail = Reader("Referente3_IndEMail").ToString
          .Referente4_Nominativo = Reader("Referente4_Nominativo").ToString
          .Referente4_Titolo = Reader("Referente4_Titolo").ToString
          .Referente4_NumTelUff = Reader("Referente4_NumTelUff").ToString
          .Referente4_NumTelCell = Reader("Referente4_NumTelCell").ToString
          .Referente4_NumTelFax = Reader("Referente4_NumTelFax").ToString
          .Referente4_IndEMail = Reader("Referente4_IndEMail").ToString
          .Referente5_Nominativo = Reader("Referente5_Nominativo").ToString
          .Referente5_Titolo = Reader("Referente5_Titolo").ToString
          .Referente5_NumTelUff = Reader("Referente5_NumTelUff").ToString
          .Referente5_NumTelCell = Reader("Referente5_NumTelCell").ToString
          .Referente5_NumTelFax = Reader("Referente5_NumTelFax").ToString
          .Referente5_IndEMail = Reader("Referente5_IndEMail").ToString
          .Nota = Reader("Nota").ToString
          .CC_Banca = Reader("CC_Banca").ToString
          .CC_Filiale = Reader("CC_Filiale").ToString
          .CC_FilialeIndirizzo = Reader("CC_FilialeIndirizzo").ToString
          .CC_IBAN = Reader("CC_IBAN").ToString
          ' The flag columns carry an FL prefix while the fields use other names: FLCeDi feeds
          ' IsCeDi, FLEstero feeds IsEstero and FLTabacchi feeds IsTabacchi.
          .IsCeDi = CType(Reader("FLCeDi"), Boolean)
          .DocAcqNumAuto = CType(Reader("FLDocAcqNumAuto"), Boolean)
          .DocAcqDataMovMerceNow = CType(Reader("FLDocAcqDataMovMerceNow"), Boolean)
          .IsEstero = CType(Reader("FLEstero"), Boolean)
          .IsTabacchi = CType(Reader("FLTabacchi"), Boolean)
          ' Kept as the raw object from the reader so it can be sent back unchanged to
          ' uspUpdFornitore and uspDelFornitore.
          .TimeStamp = Reader("TimeStampCol")
        End With
      End If
    Finally
      ' Closing in Finally releases the reader even when one of the casts above throws.
      Reader.Close()
    End Try
    Return Item
  End Function

  ''' <summary>
  ''' Returns the IDFornitore of a row with FLCeDi = 1, or -1 when the scalar comes back as Nothing.
  ''' With MakeItem True and no match, a row with Descrizione "Ce.Di." and IsCeDi True is inserted
  ''' through AddItem and its new ID is returned. With MakeItem False the caller gets -1 and nothing
  ''' is written.
  ''' </summary>
  Public Function GetItemIDCeDi(MakeItem As Boolean) As Integer
    Dim query As String = _
    "SELECT {0} " & _
    "FROM {1} " & _
    "WHERE {2} = 1"
    query = String.Format(query, "IDFornitore", "Fornitore", "FLCeDi")
    Dim id As Object = _MSSqlServer.ExecuteScalar(query, _DBConn)
    Dim tmpID As Integer = If(id Is Nothing, -1, CType(id, Integer))
    If tmpID = -1 Then
      If MakeItem Then
        Dim newItem As New Fornitore
        newItem.SetDefault()
        newItem.Descrizione = "Ce.Di."
        newItem.IsCeDi = True
        AddItem(newItem)
        ' AddItem takes newItem ByRef and stores in it the ID assigned by uspInsFornitore, which
        ' is the value read here.
        tmpID = newItem.ID
      End If
    End If
    Return tmpID
  End Function

  ''' <summary>
  ''' Follows the same pattern as GetItemIDCeDi for the FLTabacchi flag. It returns the existing ID,
  ''' or with MakeItem a newly inserted row described as "Fornitore Generico Tabacchi" with
  ''' IsTabacchi True, or otherwise -1.
  ''' </summary>
  Public Function GetItemIDTabacchi(MakeItem As Boolean) As Integer
    Dim query As String = _
    "SELECT {0} " & _
    "FROM {1} " & _
    "WHERE {2} = 1"
    query = String.Format(query, "IDFornitore", "Fornitore", "FLTabacchi")
    Dim id As Object = _MSSqlServer.ExecuteScalar(query, _DBConn)
    Dim tmpID As Integer = If(id Is Nothing, -1, CType(id, Integer))
    If tmpID = -1 Then
      If MakeItem Then
        Dim newItem As New Fornitore
        newItem.SetDefault()
        newItem.Descrizione = "Fornitore Generico Tabacchi"
        newItem.IsTabacchi = True
        AddItem(newItem)
        tmpID = newItem.ID
      End If
    End If
    Return tmpID
  End Function

  ''' <summary>
  ''' Finds the row by Codice and maps both a Nothing and a DBNull result to -1. With MakeItem it
  ''' inserts a row whose Codice is the trimmed input and whose Descrizione is built from it; for
  ''' example, " F01 " becomes Codice "F01" and Descrizione "Fornitore F01". The lookup itself uses
  ''' the input as given, with only its quotes doubled, so " F01 " is searched untrimmed.
  ''' </summary>
  Public Function GetItemID(Codice As String, MakeItem As Boolean) As Integer
    Dim query As String = _
    "SELECT {0} " & _
    "FROM {1} " & _
    "WHERE {2} = '{3}'"
    query = String.Format(query, "IDFornitore", "Fornitore", "Codice", Codice.Replace("'", "''"))
    Dim id As Object = _MSSqlServer.ExecuteScalar(query, _DBConn)
    Dim tmpID As Integer = If(id Is Nothing OrElse IsDBNull(id), -1, CType(id, Integer))
    If tmpID = -1 Then
      If MakeItem Then
        Dim newItem As New Fornitore
        newItem.SetDefault()
        newItem.Codice = Codice.Trim
        newItem.Descrizione = String.Format("Fornitore {0}", newItem.Codice)
        AddItem(newItem)
        tmpID = newItem.ID
      End If
    End If
    Return tmpID
  End Function

  ''' <summary>
  ''' Finds the row by PartitaIVA and returns -1 when Nothing or NULL comes back; it never inserts.
  ''' Quotes are doubled but the value is not trimmed, unlike in ControllaPartitaIVAUnivoca. A
  ''' Nothing argument is passed through, and String.Format renders it as an empty literal, so it
  ''' matches a row with an empty PartitaIVA.
  ''' </summary>
  Public Function GetItemID(PartitaIVA As String) As Integer
    Dim query As String = _
    "SELECT {0} " & _
    "FROM {1} " & _
    "WHERE {2} = '{3}'"
    query = String.Format(query, "IDFornitore", "Fornitore", "PartitaIVA", If(PartitaIVA Is Nothing, PartitaIVA, PartitaIVA.Replace("'", "''")))
    Dim id As Object = _MSSqlServer.ExecuteScalar(query, _DBConn)
    If id IsNot Nothing AndAlso Not IsDBNull(id) Then
      Return CType(id, Integer)
    End If
    Return -1
  End Function

  ''' <summary>
  ''' Returns IDSchemaPagForn for the given row, or -1 when no row matches or the column is NULL;
  ''' this is the same -1 that SetDefault puts in IDSchemaPagForn.
  ''' </summary>
  Public Function GetItemIDSchemaPagForn(IDFornitore As Integer) As Integer
    Dim query As String = _
    "SELECT {0} " & _
    "FROM {1} " & _
    "WHERE {2} = {3}"
    query = String.Format(query, "IDSchemaPagForn", "Fornitore", "IDFornitore", IDFornitore)
    Dim id As Object = _MSSqlServer.ExecuteScalar(query, _DBConn)
    If id IsNot Nothing AndAlso Not IsDBNull(id) Then
      Return CType(id, Integer)
    End If
    Return -1
  End Function

  ''' <summary>
  ''' Inserts the item through uspInsFornitore and writes the new IDFornitore and TimeStamp back
  ''' into Item. The two names given to the SqlDBStoredProc constructor match the last two
  ''' parameters, which are sent with the placeholders Nothing and -1; after the call, the ID and
  ''' timestamp are taken from IDFieldValue and TimeStampFieldValue.
  ''' </summary>
  Public Sub AddItem(ByRef Item As Fornitore)
    Dim DBSP As New CrSharedServerDBInsUpd.SqlDBStoredProc("uspInsFornitore", "@TimeStampCol", "@IDFornitore")
    With DBSP
      ' Each value in ParamValues sits at the same index as its name here, 69 entries in each
      ' array, so a new column must be added at the same position in both.
      .ParamNames = New String() {"@CodPriorita", "@Descrizione", "@RagioneSociale", "@Codice", _
                                  "@Indirizzo", "@Citta", "@CAP", "@Provincia", "@IndirizzoMail", _
                                  "@Telefono1", "@Telefono2", "@PartitaIVA", "@CodiceFiscale", _
                                  "@CodTipoFileAnag", "@CodTipoFileDoc", "@CodTipoFileOrdini", _
                                  "@PathFileAnag", "@PathFileDoc", "@PathFileOrdini", _
                                    "@FileAnag", "@FileDoc", "@FileOrdini", "@DataImportAnag", _
                                  "@IDUnitaMisuraAcq", "@FLPrezziCartone", "@FLVarArtInfo", _
                                  "@IDSchemaPagForn", _
                                  "@Referente1_Nominativo", "@Referente1_Titolo", "@Referente1_NumTelUff", _
                                  "@Referente1_NumTelCell", "@Referente1_NumTelFax", "@Referente1_IndEMail", _
                                  "@Referente2_Nominativo", "@Referente2_Titolo", "@Referente2_NumTelUff", _
                                  "@Referente2_NumTelCell", "@Referente2_NumTelFax", "@Referente2_IndEMail", _
                                  "@Referente3_Nominativo", "@Referente3_Titolo", "@Referente3_NumTelUff", _
                                  "@Referente3_NumTelCell", "@Referente3_NumTelFax", "@Referente3_IndEMail", _
                                  "@Referente4_Nominativo", "@Referente4_Titolo", "@Referente4_NumTelUff", _
                                  "@Referente4_NumTelCell", "@Referente4_NumTelFax", "@Referente4_IndEMail", _
                                  "@Referente5_Nominativo", "@Referente5_Titolo", "@Referente5_NumTelUff", _
                                  "@Referente5_NumTelCell", "@Referente5_NumTelFax", "@Referente5_IndEMail", _
                                  "@Nota", "@CC_Banca", "@CC_Filiale", "@CC_FilialeIndirizzo", "@CC_IBAN", _
                                  "@FLCeDi", "@FLDocAcqNumAuto", "@FLDocAcqDataMovMerceNow", _
                                  "@FLEstero", "@FLTabacchi", _
                                  "@TimeStampCol", "@IDFornitore"}
      ' The enum fields are sent with ToString("D"), which gives the decimal digits of their
      ' value; for example, enum value 2 is sent as "2", which GetItem reads back through CShort.
      .ParamValues = New Object() {Item.CodPriorita, Item.Descrizione, Item.RagioneSociale, Item.Codice, _
                                   Item.Indirizzo, Item.Citta, Item.CAP, Item.Provincia, Item.IndirizzoMail, _
                                   Item.Telefono1, Item.Telefono2, Item.PartitaIVA, Item.CodiceFiscale, _
                                   Item.CodTipoFileAnag.ToString("D"), _
                                   Item.CodTipoFileDoc.ToString("D"), _
                                   Item.CodTipoFileOrdini.ToString("D"), _
                                   Item.PathFileAnag, Item.PathFileDoc, Item.PathFileOrdini, _
                                   Item.FileAnag, Item.FileDoc, Item.FileOrdini, Item.DataImportAnag, _
                                   Item.IDUnitaMisuraAcq, Item.FLPrezziCartone, Item.FLVarArtInfo, _
                                   Item.IDSchemaPagForn, _
                                   Item.Referente1_Nominativo, _
                                   Item.Referente1_Titolo, Item.Referente1_NumTelUff, _
                                   Item.Referente1_NumTelCell, Item.Referente1_NumTelFax, Item.Referente1_IndEMail, _
                                   Item.Referente2_Nominativo, _
                                   Item.Referente2_Titolo, Item.Referente2_NumTelUff, _
                                   Item.Referente2_NumTelCell, Item.Referente2_NumTelFax, Item.Referente2_IndEMail, _
                                   Item.Referente3_Nominativo, _
                                   Item.Referente3_Titolo, Item.Referente3_NumTelUff, _
                                   Item.Referente3_NumTelCell, Item.Referente3_NumTelFax, Item.Referente3_IndEMail, _
                                   Item.Referente4_Nominativo, _
                                   Item.Referente4_Titolo, Item.Referente4_NumTelUff, _
                                   Item.Referente4_NumTelCell, Item.Referente4_NumTelFax, Item.Referente4_IndEMail, _
                                   Item.Referente5_Nominativo, _
                                   Item.Referente5_Titolo, Item.Referente5_NumTelUff, _
                                   Item.Referente5_NumTelCell, Item.Referente5_NumTelFax, Item.Referente5_IndEMail, _
                                   Item.Nota, Item.CC_Banca, Item.CC_Filiale, Item.CC_FilialeIndirizzo, Item.CC_IBAN, _
                                   Item.IsCeDi, _
                                   Item.DocAcqNumAuto, _
                                   Item.DocAcqDataMovMerceNow, _
                                   Item.IsEstero, Item.IsTabacchi, _
                                   Nothing, -1}
    End With
    ' If the procedure call throws, the lines below do not run, so Item keeps its previous ID and
    ' TimeStamp and no log entry is written.
    _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, CrSharedServerDBInsUpd.ReturnValueType.None, 360)
    ' GetItemIDCeDi, GetItemIDTabacchi and GetItemID read Item.ID right after AddItem to return
    ' the new row's ID, so this assignment must stay inside AddItem.
    Item.ID = CType(DBSP.IDFieldValue, Integer)
    Item.TimeStamp = DBSP.TimeStampFieldValue
    ' Logging happens only after a successful call and records the parameter names and values that
    ' were sent.
    Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.UserEvents, "Fornitori AddItem", DBSP.ParamNames, DBSP.ParamValues, Nothing)
  End Sub

  Public Sub UpdItem(ByRef Item As Fornitore)
    Dim DBSP As New CrSharedServerDBInsUpd.SqlDBStoredProc("uspUpdFornitore", "@TimeStampCol", Nothing)
    With DBSP
      ' Same layout as in AddItem, except that @IDFornitore comes first and the list ends with
      ' @OriginalTimeStampCol and @TimeStampCol, giving 70 entries in both names and values.
      .ParamNames = New String() {"@IDFornitore", "@CodPriorita", "@Descrizione", "@RagioneSociale", "@Codice", _
                                  "@Indirizzo", "@Citta", "@CAP", "@Provincia", "@IndirizzoMail", _
                                  "@Telefono1", "@Telefono2", "@PartitaIVA", "@CodiceFiscale", _
                                  "@CodTipoFileAnag", "@CodTipoFileDoc", "@CodTipoFileOrdini", _
                                  "@PathFileAnag", "@PathFileDoc", "@PathFileOrdini", _
                                    "@FileAnag", "@FileDoc", "@FileOrdini", "@DataImportAnag", _
                                    "@IDUnitaMisuraAcq", "@FLPrezziCartone", "@FLVarArtInfo", _
                                    "@IDSchemaPagForn", _
                                  "@Referente1_Nominativo", "@Referente1_Titolo", "@Referente1_NumTelUff", _
                                  "@Referente1_NumTelCell", "@Referente1_NumTelFax", "@Referente1_IndEMail", _
                                  "@Referente2_Nominativo", "@Referente2_Titolo", "@Referente2_NumTelUff", _
                                  "@Referente2_NumTelCell", "@Referente2_NumTelFax", "@Referente2_IndEMail", _
                                  "@Referente3_Nominativo", "@Referente3_Titolo", "@Referente3_NumTelUff", _
                                  "@Referente3_NumTelCell", "@Referente3_NumTelFax", "@Referente3_IndEMail", _
                                  "@Referente4_Nominativo", "@Referente4_Titolo", "@Referente4_NumTelUff", _
                                  "@Referente4_NumTelCell", "@Referente4_NumTelFax", "@Referente4_IndEMail", _
                                  "@Referente5_Nominativo", "@Referente5_Titolo", "@Referente5_NumTelUff", _
                                  "@Referente5_NumTelCell", "@Referente5_NumTelFax", "@Referente5_IndEMail", _
                                     "@Nota", "@CC_Banca", "@CC_Filiale", "@CC_FilialeIndirizzo", "@CC_IBAN", _
                                     "@FLCeDi", "@FLDocAcqNumAuto", "@FLDocAcqDataMovMerceNow", _
                                     "@FLEstero", "@FLTabacchi", _
                                     "@OriginalTimeStampCol", "@TimeStampCol"}
      .ParamValues = New Object() {Item.ID, Item.CodPriorita, Item.Descrizione, Item.RagioneSociale, Item.Codice, _
                                   Item.Indirizzo, Item.Citta, Item.CAP, Item.Provincia, Item.IndirizzoMail, _
                                   Item.Telefono1, Item.Telefono2, Item.PartitaIVA, Item.CodiceFiscale, _
                                   Item.CodTipoFileAnag.ToString("D"), _
                                   Item.CodTipoFileDoc.ToString("D"), _
                                   Item.CodTipoFileOrdini.ToString("D"), _
                                   Item.PathFileAnag, Item.PathFileDoc, Item.PathFileOrdini, _
                                   Item.FileAnag, Item.FileDoc, Item.FileOrdini, Item.DataImportAnag, _
                                   Item.IDUnitaMisuraAcq, Item.FLPrezziCartone, Item.FLVarArtInfo, _
                                   Item.IDSchemaPagForn, _
                                   Item.Referente1_Nominativo, _
                                   Item.Referente1_Titolo, Item.Referente1_NumTelUff, _
                                   Item.Referente1_NumTelCell, Item.Referente1_NumTelFax, Item.Referente1_IndEMail, _
                                   Item.Referente2_Nominativo, _
                                   Item.Referente2_Titolo, Item.Referente2_NumTelUff, _
                                   Item.Referente2_NumTelCell, Item.Referente2_NumTelFax, Item.Referente2_IndEMail, _
                                   Item.Referente3_Nominativo, _
                                   Item.Referente3_Titolo, Item.Referente3_NumTelUff, _
                                   Item.Referente3_NumTelCell, Item.Referente3_NumTelFax, Item.Referente3_IndEMail, _
                                   Item.Referente4_Nominativo, _
                                   Item.Referente4_Titolo, Item.Referente4_NumTelUff, _
                                   Item.Referente4_NumTelCell, Item.Referente4_NumTelFax, Item.Referente4_IndEMail, _
                                   Item.Referente5_Nominativo, _
                                   Item.Referente5_Titolo, Item.Referente5_NumTelUff, _
                                   Item.Referente5_NumTelCell, Item.Referente5_NumTelFax, Item.Referente5_IndEMail, _
                                   Item.Nota, Item.CC_Banca, Item.CC_Filiale, Item.CC_FilialeIndirizzo, Item.CC_IBAN, _
                                   Item.IsCeDi, _
                                   Item.DocAcqNumAuto, _
                                   Item.DocAcqDataMovMerceNow, _
                                   Item.IsEstero, Item.IsTabacchi, _
                                   Item.TimeStamp, Nothing}
    End With
    _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, CrSharedServerDBInsUpd.ReturnValueType.None, 360)
    ' Must follow the call; without it, the next UpdItem or DelItem on this structure would send
    ' the timestamp from before this update.
    Item.TimeStamp = DBSP.TimeStampFieldValue
    Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.UserEvents, "Fornitori UpdItem", DBSP.ParamNames, DBSP.ParamValues, Nothing)
  End Sub

  ''' <summary>
  ''' Deletes the row by Item.ID and sends Item.TimeStamp with it. No ID or timestamp name is given
  ''' to the constructor, and nothing is written back to Item.
  ''' </summary>
  Public Sub DelItem(ByRef Item As Fornitore)
    Dim DBSP As New CrSharedServerDBInsUpd.SqlDBStoredProc("uspDelFornitore", Nothing, Nothing)
    With DBSP
      .ParamNames = New String() {"@IDFornitore", "@TimeStampCol"}
      ' The ID and the timestamp are the only values sent, each at the same position as its name.
      .ParamValues = New Object() {Item.ID, Item.TimeStamp}
    End With
    _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, CrSharedServerDBInsUpd.ReturnValueType.None, 360)
    Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.UserEvents, "Fornitori DelItem", DBSP.ParamNames, DBSP.ParamValues, Nothing)
  End Sub

  ''' <summary>
  ''' Validates Item and returns the first rule that fails as a Fornitore_CheckItemResult, or NoErr
  ''' if none fails. The order is: code presence when CodRequired, then code uniqueness through
  ''' CheckUniqueItemCod whenever Codice is non-empty, then Descrizione. The PartitaIVA and
  ''' CodiceFiscale rules run only when GestioneFatturaElettronicaAttiva is True. It queries the
  ''' database for uniqueness but changes nothing, so callers run it before AddItem or UpdItem.
  ''' </summary>
  Public Function CheckItem(ByRef Item As Fornitore, CodRequired As Boolean, GestioneFatturaElettronicaAttiva As Boolean) As Enumerati.Fornitore_CheckItemResult
    If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then
      Return Enumerati.Fornitore_CheckItemResult.ErrCodeCanNotBeEmpty
    ElseIf Not String.IsNullOrEmpty(Item.Codice) AndAlso Not CheckUniqueItemCod(Item.Codice, Item.ID) Then
      Return Enumerati.Fornitore_CheckItemResult.ErrCodeAlreadyExists
    ElseIf String.IsNullOrEmpty(Item.Descrizione) Then
      Return Enumerati.Fornitore_CheckItemResult.ErrDescrCanNotBeEmpty
    ElseIf GestioneFatturaElettronicaAttiva Then
      ' PartitaIVA and CodiceFiscale are trimmed here, so they must not be Nothing; SetDefault and
      ' GetItem both leave them as strings. A value made only of spaces counts as empty.
      If String.IsNullOrEmpty(Item.PartitaIVA.Trim) Then
        Return Enumerati.Fornitore_CheckItemResult.ErrPartitaIVACanNotBeEmpty
      ElseIf Not Item.IsEstero AndAlso Not Stringhe.IsVatNumberOK(Item.PartitaIVA) Then
        Return Enumerati.Fornitore_CheckItemResult.ErrPartitaIVANotValid
      ElseIf Not ControllaPartitaIVAUnivoca(Item.PartitaIVA, Item.ID) Then
        Return Enumerati.Fornitore_CheckItemResult.ErrPartitaIVANotUnique
      ElseIf String.IsNullOrEmpty(Item.CodiceFiscale.Trim) Then
        Return Enumerati.Fornitore_CheckItemResult.ErrCodiceFiscaleCanNotBeEmpty
      ElseIf Not Item.IsEstero AndAlso Not Stringhe.IsFiscalCodeOK(Item.CodiceFiscale) Then
        Return Enumerati.Fornitore_CheckItemResult.ErrCodiceFiscaleNotValid
      ElseIf Not ControllaCodiceFiscaleUnivoco(Item.CodiceFiscale, Item.ID) Then
        Return Enumerati.Fornitore_CheckItemResult.ErrCodiceFiscaleNotUnique
      End If
    End If
    Return Enumerati.Fornitore_CheckItemResult.NoErr
  End Function
#End Region

#Region "Init"
  ''' <summary>
  ''' Passes DBParams to the base constructor together with the table name Fornitore, the view
  ''' viewFornitore, the ID column IDFornitore, the code column Codice and a one-element key column
  ''' array.
  ''' </summary>
  Public Sub New(ByVal DBParams As CrSharedServerDB.MSSqlServer.DBParams)
    MyBase.New(DBParams, "Fornitore", "viewFornitore", "IDFornitore", "Codice", _
               New String() {"IDFornitore"})
  End Sub
#End Region
End Class
