''' <summary>
''' Stores and loads the header records that configure an Excel import, held in a value structure
''' whose fields map to the columns of a view and to the parameters of insert, update and delete
''' stored procedures. GetItem fills a structure that starts from SetDefault with one row read by
''' ID. AddItem and UpdItem send the structure's fields and write the generated ID and the new row
''' timestamp back into the caller's copy. UpdItem and DelItem send that timestamp back to the
''' procedures. CheckItem tests the required references for each import type and is meant to be
''' called before saving.
''' </summary>
Public Class ImpExcelTestate
  Inherits AnagBaseItemWithIntID

  ''' <summary>
  ''' A value type, so each assignment copies it; AddItem and UpdItem take it ByRef only so that the
  ''' ID and TimeStamp they receive reach the caller's variable.
  ''' </summary>
  Public Structure ImpExcelTestata
    Public ID As Integer
    Public CodTipo As ImpExcelAnagInfo.TipoAnag
    Public Descrizione, FullFileName As String
    Public OffSetRighe As Short
    Public NomeFoglio As String
    Public IDClusterPrezzi As Integer
    ''' <summary>
    ''' For these references -1 means none is chosen, as set by SetDefault and tested by CheckItem.
    ''' </summary>
    Public IDFornitore, IDReparto, IDCategoria, IDClasse As Integer
    Public IDAliquotaIVA As Integer
    Public IDUnitaMisuraAcq As Integer
    Public RigaTestata As Boolean
    Public SelFile As Boolean
    Public AzzeraOrdinabilita As Boolean
    Public ChiediDateValidita As Boolean
    Public ImportaDescArtForn As Boolean
    Public UsaPrimoFoglio As Boolean
    Public UsaDescrArtForn As Boolean
    Public UsaUnitaMisuraConf As Boolean
    Public UsaUnitaMisuraAcq As Boolean
    Public UsaAlberoMerceologico As Boolean
    Public UsaPrezzoVendConsigliato As Boolean
    Public SpostaCodiciCassa As Boolean
    Public SpostaCodiciArtForn As Boolean
    Public DecArrotondamento As Byte
    Public Nota As String
    ''' <summary>
    ''' Holds the value of the TimeStampCol column or of the procedures' timestamp output exactly as
    ''' returned, and is sent back unchanged by UpdItem and DelItem.
    ''' </summary>
    Public TimeStamp As Object
    ''' <summary>
    ''' The code and rate fields from here down are only read by GetItem from the view; AddItem and
    ''' UpdItem never send them.
    ''' </summary>
    Public CodClusterPrezzi As String
    Public CodForn As String
    Public CodRepCassa As String
    Public CodCategoria As String
    Public CodClasse As String
    Public SiglaUMAcq As String
    Public AliquotaIVA As Decimal

    ''' <summary>
    ''' A structure's fields start at zero and Nothing, so this sets the -1 markers, empty strings
    ''' instead of Nothing, and 3 rounding decimals; GetItem relies on it to return a usable value
    ''' when no row is found.
    ''' </summary>
    Public Sub SetDefault()
      ID = -1
      CodTipo = ImpExcelAnagInfo.TipoAnag.None
      Descrizione = String.Empty
      FullFileName = String.Empty
      OffSetRighe = 0
      NomeFoglio = String.Empty
      IDClusterPrezzi = -1
      IDFornitore = -1
      IDReparto = -1
      IDCategoria = -1
      IDClasse = -1
      IDAliquotaIVA = -1
      IDUnitaMisuraAcq = -1
      RigaTestata = False
      SelFile = False
      AzzeraOrdinabilita = False
      ChiediDateValidita = False
      ImportaDescArtForn = False
      UsaPrimoFoglio = False
      UsaDescrArtForn = False
      UsaUnitaMisuraConf = False
      UsaUnitaMisuraAcq = False
      UsaAlberoMerceologico = False
      UsaPrezzoVendConsigliato = False
      SpostaCodiciCassa = False
      SpostaCodiciArtForn = False
      DecArrotondamento = 3
      Nota = String.Empty
      TimeStamp = Nothing
      CodClusterPrezzi = String.Empty
      CodForn = String.Empty
      CodRepCassa = String.Empty
      CodCategoria = String.Empty
      CodClasse = String.Empty
      SiglaUMAcq = String.Empty
      AliquotaIVA = -1
    End Sub
  End Structure

  ''' <summary>
  ''' When no row matches, the result keeps the SetDefault values, including ID = -1, which is how a
  ''' caller can tell that nothing was found.
  ''' </summary>
  Public Function GetItem(ByVal IDImpExcelTestata As Integer) As ImpExcelTestata
    Dim Ret As New ImpExcelTestata
    ' The Integer ID is placed in the text as a number, e.g. 42 gives "SELECT * FROM
    ' viewImpExcelTestata WHERE IDImpExcelTestata = 42".
    Dim sQuery As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewImpExcelTestata", "IDImpExcelTestata", IDImpExcelTestata)
    Dim drItems As SqlClient.SqlDataReader = _
      New Sydadex.DB.SqlServer.MSSqlServer().ExecuteReader(sQuery, _DBConn, CommandBehavior.SingleResult, 360)
    Ret.SetDefault()
    Try
      ' Only the first row is read.
      If drItems.Read Then
        Ret.ID = CInt(drItems("IDImpExcelTestata"))
        ' The type code is read as a Short and cast to the enum.
        Ret.CodTipo = CType(CShort(drItems("CodTipo")), ImpExcelAnagInfo.TipoAnag)
        Ret.Descrizione = drItems("Descrizione").ToString
        Ret.FullFileName = drItems("FullFileName").ToString
        Ret.OffSetRighe = CShort(drItems("OffSetRighe"))
        Ret.NomeFoglio = drItems("NomeFoglio").ToString
        Ret.IDClusterPrezzi = CInt(drItems("IDClusterPrezzi"))
        Ret.IDFornitore = CInt(drItems("IDFornitore"))
        Ret.IDReparto = CInt(drItems("IDReparto"))
        Ret.IDCategoria = CInt(drItems("IDCategoria"))
        Ret.IDClasse = CInt(drItems("IDClasse"))
        Ret.IDAliquotaIVA = CInt(drItems("IDAliquotaIVA"))
        Ret.IDUnitaMisuraAcq = CInt(drItems("IDUnitaMisuraAcq"))
        ' The FL columns are flags; CBool turns any nonzero value into True.
        Ret.SelFile = CBool(drItems("FLSelFile"))
        Ret.RigaTestata = CBool(drItems("FLRigaTestata"))
        Ret.AzzeraOrdinabilita = CBool(drItems("FLAzzeraOrdinabilita"))
        Ret.ChiediDateValidita = CBool(drItems("FLChiediDateValidita"))
        Ret.ImportaDescArtForn = CBool(drItems("FLImportaDescArtForn"))
        Ret.UsaPrimoFoglio = CBool(drItems("FLUsaPrimoFoglio"))
        Ret.UsaDescrArtForn = CBool(drItems("FLUsaDescrArtForn"))
        Ret.UsaUnitaMisuraConf = CBool(drItems("FLUsaUnitaMisuraConf"))
        Ret.UsaUnitaMisuraAcq = CBool(drItems("FLUsaUnitaMisuraAcq"))
        Ret.UsaAlberoMerceologico = CBool(drItems("FLUsaAlberoMerceologico"))
        Ret.UsaPrezzoVendConsigliato = CBool(drItems("FLUsaPrezzoVendConsigliato"))
        Ret.SpostaCodiciCassa = CBool(drItems("FLSpostaCodiciCassa"))
        Ret.SpostaCodiciArtForn = CBool(drItems("FLSpostaCodiciArtForn"))
        Ret.DecArrotondamento = CByte(drItems("DecArrotondamento"))
        ' ToString turns a DBNull note into an empty string.
        Ret.Nota = drItems("Nota").ToString
        Ret.TimeStamp = drItems("TimeStampCol")
        Ret.CodClusterPrezzi = drItems("CodClusterPrezzi").ToString
        Ret.CodForn = drItems("CodForn").ToString
        Ret.CodRepCassa = drItems("CodRepCassa").ToString
        Ret.CodCategoria = drItems("CodCategoria").ToString
        Ret.CodClasse = drItems("CodClasse").ToString
        Ret.SiglaUMAcq = drItems("SiglaUMAcq").ToString
        Ret.AliquotaIVA = CDec(drItems("AliquotaIVA"))
      End If
    Finally
      ' The reader is closed even when a conversion throws, so the connection is free for the next
      ' command.
      drItems.Close()
    End Try
    Return Ret
  End Function

  ''' <summary>
  ''' The procedure's constructor is given the names of the two output parameters, the timestamp and
  ''' the new ID, whose values are read back after execution.
  ''' </summary>
  Public Sub AddItem(ByRef Item As ImpExcelTestata)
    Dim spITM As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsImpExcelTestata", _
                                                                    "@TimeStampCol", "@IDImpExcelTestata")
    ' Names and values are parallel arrays: the value at each index goes to the name at the same
    ' index, so a new column must be inserted at the same position in both.
    spITM.ParamNames =
      New String() {"@CodTipo", "@Descrizione",
                    "@FullFileName", "@FLRigaTestata", "@OffSetRighe", "@NomeFoglio",
                    "@IDClusterPrezzi", "@IDFornitore", "@IDReparto", "@IDCategoria",
                    "@IDClasse", "@IDAliquotaIVA", "@IDUnitaMisuraAcq",
                    "@FLSelFile", "@FLAzzeraOrdinabilita",
                    "@FLChiediDateValidita", "@FLImportaDescArtForn",
                    "@FLUsaPrimoFoglio", "@FLUsaDescrArtForn",
                    "@FLUsaUnitaMisuraConf", "@FLUsaUnitaMisuraAcq",
                    "@FLUsaAlberoMerceologico", "@FLUsaPrezzoVendConsigliato",
                    "@FLSpostaCodiciCassa", "@FLSpostaCodiciArtForn",
                    "@DecArrotondamento", "@Nota", "@TimeStampCol", "@IDImpExcelTestata"}
    ' ToString("D") sends the enum's numeric value as text, and each Boolean is sent as 1 or 0.
    spITM.ParamValues =
      New Object() {Item.CodTipo.ToString("D"), Item.Descrizione,
                    Item.FullFileName, If(Item.RigaTestata, 1, 0), Item.OffSetRighe, Item.NomeFoglio,
                    Item.IDClusterPrezzi, Item.IDFornitore, Item.IDReparto, Item.IDCategoria,
                    Item.IDClasse, Item.IDAliquotaIVA, Item.IDUnitaMisuraAcq,
                    If(Item.SelFile, 1, 0), If(Item.AzzeraOrdinabilita, 1, 0),
                    If(Item.ChiediDateValidita, 1, 0), If(Item.ImportaDescArtForn, 1, 0),
                    If(Item.UsaPrimoFoglio, 1, 0), If(Item.UsaDescrArtForn, 1, 0),
                    If(Item.UsaUnitaMisuraConf, 1, 0), If(Item.UsaUnitaMisuraAcq, 1, 0),
                    If(Item.UsaAlberoMerceologico, 1, 0), If(Item.UsaPrezzoVendConsigliato, 1, 0),
                    If(Item.SpostaCodiciCassa, 1, 0), If(Item.SpostaCodiciArtForn, 1, 0),
                    Item.DecArrotondamento, Item.Nota, Nothing, -1}
    ' Uses a new helper instance only for this call, with no return value expected.
    Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(spITM, _DBConn, Sydadex.DB.SqlServer.MSSqlServer.ReturnValueType.None, 360)
    ' The output values exposed by the procedure object are copied into the caller's structure
    ' through ByRef.
    Item.ID = CInt(spITM.IDFieldValue)
    Item.TimeStamp = spITM.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' The row is chosen by Item.ID; there is no ID output here, so only the timestamp output name is
  ''' given.
  ''' </summary>
  Public Sub UpdItem(ByRef Item As ImpExcelTestata)
    Dim spITM As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdImpExcelTestata", _
                                                                    "@TimeStampCol", Nothing)
    spITM.ParamNames =
      New String() {"@IDImpExcelTestata", "@CodTipo", "@Descrizione",
                    "@FullFileName", "@FLRigaTestata", "@OffSetRighe", "@NomeFoglio",
                    "@IDClusterPrezzi", "@IDFornitore", "@IDReparto", "@IDCategoria",
                    "@IDClasse", "@IDAliquotaIVA", "@IDUnitaMisuraAcq",
                    "@FLSelFile", "@FLAzzeraOrdinabilita",
                    "@FLChiediDateValidita", "@FLImportaDescArtForn",
                    "@FLUsaPrimoFoglio", "@FLUsaDescrArtForn",
                    "@FLUsaUnitaMisuraConf", "@FLUsaUnitaMisuraAcq",
                    "@FLUsaAlberoMerceologico", "@FLUsaPrezzoVendConsigliato",
                    "@FLSpostaCodiciCassa", "@FLSpostaCodiciArtForn",
                    "@DecArrotondamento", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
    ' Same order as the names: ID first, then the stored timestamp as @OriginalTimeStampCol, and
    ' Nothing as the slot for the @TimeStampCol output.
    spITM.ParamValues =
      New Object() {Item.ID, Item.CodTipo.ToString("D"), Item.Descrizione,
                    Item.FullFileName, If(Item.RigaTestata, 1, 0), Item.OffSetRighe, Item.NomeFoglio,
                    Item.IDClusterPrezzi, Item.IDFornitore, Item.IDReparto, Item.IDCategoria,
                    Item.IDClasse, Item.IDAliquotaIVA, Item.IDUnitaMisuraAcq,
                    If(Item.SelFile, 1, 0), If(Item.AzzeraOrdinabilita, 1, 0),
                    If(Item.ChiediDateValidita, 1, 0), If(Item.ImportaDescArtForn, 1, 0),
                    If(Item.UsaPrimoFoglio, 1, 0), If(Item.UsaDescrArtForn, 1, 0),
                    If(Item.UsaUnitaMisuraConf, 1, 0), If(Item.UsaUnitaMisuraAcq, 1, 0),
                    If(Item.UsaAlberoMerceologico, 1, 0), If(Item.UsaPrezzoVendConsigliato, 1, 0),
                    If(Item.SpostaCodiciCassa, 1, 0), If(Item.SpostaCodiciArtForn, 1, 0),
                    Item.DecArrotondamento, Item.Nota, Item.TimeStamp, Nothing}
    Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(spITM, _DBConn, Sydadex.DB.SqlServer.MSSqlServer.ReturnValueType.None, 360)
    ' Keeping the new timestamp lets a later UpdItem or DelItem on the same structure send the
    ' current value.
    Item.TimeStamp = spITM.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' Sends only the ID and the stored timestamp; there are no output parameters and nothing is
  ''' written back into Item.
  ''' </summary>
  Public Sub DelItem(ByRef Item As ImpExcelTestata)
    Dim spITM As New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelImpExcelTestata", Nothing, Nothing)
    spITM.ParamNames = _
      New String() {"@IDImpExcelTestata", "@TimeStampCol"}
    spITM.ParamValues = _
      New Object() {Item.ID, Item.TimeStamp}
    Call New Sydadex.DB.SqlServer.MSSqlServer().ExecStoredProcedure(spITM, _DBConn, Sydadex.DB.SqlServer.MSSqlServer.ReturnValueType.None, 360)
  End Sub

  Public Enum CheckItemResult
    OK
    RepartoCassaObbligatorio
    ClusterPrezziObbligatorio
  End Enum

  ''' <summary>
  ''' Only the ArtForn type has requirements, and the department is checked before the price
  ''' cluster: IDReparto = -1 with IDClusterPrezzi = -1 gives RepartoCassaObbligatorio, while
  ''' IDReparto = 5 with IDClusterPrezzi = -1 gives ClusterPrezziObbligatorio.
  ''' </summary>
  Public Function CheckItem(ByRef Item As ImpExcelTestata) As CheckItemResult
    Select Case Item.CodTipo
      Case ImpExcelAnagInfo.TipoAnag.ArtForn
        If Item.IDReparto = -1 Then
          Return CheckItemResult.RepartoCassaObbligatorio
        ElseIf Item.IDClusterPrezzi = -1 Then
          Return CheckItemResult.ClusterPrezziObbligatorio
        End If
      ' Every other type passes without checks.
      Case Else

    End Select
    Return CheckItemResult.OK
  End Function

  ''' <summary>
  ''' Passes the table, the view that GetItem also queries, and the key column to the base class.
  ''' </summary>
  Public Sub New(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)
    MyBase.New(DBParams, "ImpExcelTestata", "viewImpExcelTestata", "IDImpExcelTestata", Nothing)
  End Sub

End Class
