' Reads and maintains ComponenteDistintaBase records, moving each one between the database and a
' ComponenteDiBa structure. GetItem reads one row from viewComponenteDistintaBase by ID. AddItem,
' UpdItem and DelItem call stored procedures and write their parameters to the log once each call
' returns. The row's TimeStampCol value travels in the structure: AddItem and UpdItem store the
' value the procedure hands back, and UpdItem and DelItem send the stored value. Callers should
' therefore pass the structure last returned by GetItem, AddItem or UpdItem. CheckItem only checks
' that a description is present.
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

Public Class ComponentiDiBa
    Inherits AnagBaseItemWithIntIDAndStrCode

#Region "Public Structures"
    ''' <summary>
    ''' Carries one component between the database and callers. A structure whose ID is -1 with the
    ''' SetDefault values is what GetItem returns when no row matches.
    ''' </summary>
    Public Structure ComponenteDiBa
        Public ID As Integer
        Public CodTipo As Base.Enumerati.ComponentiDiBa_Tipo
        Public Codice As String
        Public Descrizione As String
        Public CodTipoUtilizzo As Base.Enumerati.ComponentiDiBa_TipoUtilizzo
        Public PercScarto As Decimal
        ''' <summary>
        ''' Filled by GetItem from FLUtilizzato; AddItem and UpdItem never send it.
        ''' </summary>
        Public Utilizzato As Boolean
        ''' <summary>
        ''' Holds the TimeStampCol value as read or returned, and UpdItem and DelItem send it back
        ''' unchanged.
        ''' </summary>
        Public TimeStamp As Object
        Public DescrTipo As String
        Public DescrTipoUtilizzo As String

        ''' <summary>
        ''' GetItem calls this before reading, so every field has a value even when no row is found.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.CodTipo = Base.Enumerati.ComponentiDiBa_Tipo.ProdottoPF
            Me.Codice = String.Empty
            Me.CodTipoUtilizzo = Base.Enumerati.ComponentiDiBa_TipoUtilizzo.ComponenteSpec
            Me.Descrizione = String.Empty
            Me.PercScarto = 0
            Me.Utilizzato = False
            Me.TimeStamp = Nothing
            Me.DescrTipo = String.Empty
            Me.DescrTipoUtilizzo = String.Empty
        End Sub

    End Structure
#End Region

#Region "Public Enums"
    Public Enum ComponentiDiBa_CheckItemResult
        OK
        DescrizioneObbligatoria
    End Enum
#End Region

#Region "Public methods"
    Public Function GetItem(ByVal IDCompDistintaBase As Integer) As ComponenteDiBa
        ' The ID is an Integer, so it formats as plain digits; for example, 15 gives WHERE
        ' IDCompDistintaBase = 15.
        Dim sql As String = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewComponenteDistintaBase", "IDCompDistintaBase", IDCompDistintaBase)
        Dim dr As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(sql, _DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As ComponenteDiBa
        Item.SetDefault()
        ' Only the first row is read. With no row, the SetDefault values come back with ID -1.
        ' DescrTipoUtilizzo is not read here and keeps its empty default.
        If dr.Read Then
            With Item
                .ID = dr("IDCompDistintaBase")
                .CodTipo = dr("CodTipo")
                .Codice = dr("Codice").ToString
                .Descrizione = dr("Descrizione").ToString
                .CodTipoUtilizzo = dr("CodTipoUtilizzo")
                .PercScarto = dr("PercScarto")
                .Utilizzato = dr("FLUtilizzato")
                .TimeStamp = dr("TimeStampCol")
                .DescrTipo = dr("DescrTipo").ToString
            End With
        End If
        ' Closing the reader frees _DBConn for the next command run on it.
        dr.Close()

        Return Item
    End Function

    Public Sub AddItem(ByRef Item As ComponenteDiBa)
        ' Names @TimeStampCol and @IDCompDistintaBase as the parameters whose results are read
        ' back after the call through TimeStampFieldValue and IDFieldValue.
        Dim sp As New SqlDBStoredProc("uspInsCompDistintaBase", _
                                      "@TimeStampCol", _
                                      "@IDCompDistintaBase")
        With sp
            .ParamNames = New String() {"@CodTipo", _
                                        "@Codice", _
                                        "@Descrizione", _
                                        "@CodTipoUtilizzo", _
                                        "@PercScarto", _
                                        "@TimeStampCol", _
                                        "@IDCompDistintaBase"}
            ' Enums are sent as their numeric text through ToString("D"); a member with value 2
            ' goes as "2". Nothing and -1 fill the two slots whose values the procedure returns.
            .ParamValues = New Object() {Item.CodTipo.ToString("D"), _
                                         Item.Codice, _
                                         Item.Descrizione, _
                                         Item.CodTipoUtilizzo.ToString("D"), _
                                         Item.PercScarto, _
                                         Nothing, _
                                         -1}
        End With
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        ' Item is ByRef because ComponenteDiBa is a Structure. Only this way do the new ID and
        ' timestamp reach the caller's variable.
        Item.ID = sp.IDFieldValue
        Item.TimeStamp = sp.TimeStampFieldValue

        ' The log line is written only if the procedure call returned without an exception.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ComponentiDiBa AddItem", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub

    Public Sub UpdItem(ByRef Item As ComponenteDiBa)
        Dim sp As New SqlDBStoredProc("uspUpdCompDistintaBase", _
                                      "@TimeStampCol", _
                                      Nothing)
        With sp
            .ParamNames = New String() {"@IDCompDistintaBase", _
                                        "@CodTipo", _
                                        "@Codice", _
                                        "@Descrizione", _
                                        "@CodTipoUtilizzo", _
                                        "@PercScarto", _
                                        "@OriginalTimeStampCol", _
                                        "@TimeStampCol"}
            ' Item.TimeStamp goes in as @OriginalTimeStampCol. @TimeStampCol starts as Nothing,
            ' and its returned value replaces Item.TimeStamp afterwards, so a following UpdItem or
            ' DelItem sends the current value.
            .ParamValues = New Object() {Item.ID, _
                                         Item.CodTipo.ToString("D"), _
                                         Item.Codice, _
                                         Item.Descrizione, _
                                         Item.CodTipoUtilizzo.ToString("D"), _
                                         Item.PercScarto, _
                                         Item.TimeStamp, _
                                         Nothing}
        End With
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)
        Item.TimeStamp = sp.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ComponentiDiBa UpdItem", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub

    Public Sub DelItem(ByRef Item As ComponenteDiBa)
        Dim sp As New SqlDBStoredProc("uspDelCompDistintaBase", _
                                      Nothing, _
                                      Nothing)
        With sp
            .ParamNames = New String() {"@IDCompDistintaBase", _
                                        "@TimeStampCol"}
            ' DelItem reads nothing back, so Item keeps its ID and timestamp after the delete.
            .ParamValues = New Object() {Item.ID, _
                                         Item.TimeStamp}
        End With
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "ComponentiDiBa DelItem", sp.ParamNames, sp.ParamValues, Nothing)
    End Sub

    Public Function CheckItem(ByRef Item As ComponenteDiBa) As ComponentiDiBa_CheckItemResult
        CheckItem = ComponentiDiBa_CheckItemResult.OK
        ' IsNullOrEmpty rejects Nothing and "" but accepts a description made only of spaces; "  "
        ' returns OK.
        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return ComponentiDiBa_CheckItemResult.DescrizioneObbligatoria
        End If
    End Function
#End Region

#Region "Constructor"
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' Passes the table ComponenteDistintaBase, the view viewComponenteDistintaBase, the ID
        ' column, the code column Codice and the key list to the base constructor. GetItem uses
        ' the same view and ID column names.
        MyBase.New(DBParams, "ComponenteDistintaBase", _
                   "viewComponenteDistintaBase", "IDCompDistintaBase", _
                   "Codice", {"IDCompDistintaBase"})
    End Sub
#End Region

End Class
