' Reads and writes store records (PuntoVendita) in SQL Server through the _MSSqlServer helper and
' the _DBConn connection. Whole records travel as the PuntoVendita structure: GetItem fills one
' from viewPuntoVendita on top of SetDefault values, CheckItem validates it, and AddItem, UpdItem
' and DelItem send it to stored procedures. AddItem and UpdItem write the resulting ID and row
' timestamp back into the caller's variable. UpdItem and DelItem send the TimeStamp last obtained
' from GetItem, AddItem or UpdItem back to the procedures. Single columns are read or set with ad
' hoc SQL built by String.Format.
Imports Sydadex.Base

Partial Public Class PuntiVendita
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Lettura del cluster da applicare al punto di vendita
    ''' </summary>
    ''' <param name="IDPV">ID del PV</param>
    ''' <returns>Ritorna l'ID cluster o -1</returns>
    Public Function GetClusterID(ByVal IDPV As Integer) As Integer

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar( _
                    String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", "IDClusterPrezzi", "PuntoVendita", "IDPV", IDPV), _
                _DBConn)

        ' -1 is the same "no cluster" value that SetDefault puts in IDClusterPrezzi.
        If Obj IsNot Nothing Then
            Return CInt(Obj)
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Lettura ID del primo punto vendita con questa P.IVA e (opzionalmente) CF
    ''' </summary>
    ''' <param name="PartitaIVA">P.IVA da verificare</param>
    ''' <param name="CodiceFiscale">CF da verificare</param>
    ''' <returns>Ritorna IDPV o -1 se non ci sono punti vendita che soddisfano i criteri</returns>
    Public Function GetItemID(ByVal PartitaIVA As String, ByVal CodiceFiscale As String) As Integer

        Dim SQL As String
        Dim Obj As Object

        SQL = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = '{3}'{4}", _
                            "IDPV", _
                            "PuntoVendita", _
                            "PartitaIVA", _
                            Replace(PartitaIVA, "'", "''"), _
                            If(String.IsNullOrEmpty(CodiceFiscale), String.Empty, String.Format(" AND {0} = '{1}'", "CodiceFiscale", Replace(CodiceFiscale, "'", "''")))
                            )

        Obj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        ' Nothing and DBNull both give -1, the same value SetDefault places in ID.
        If Obj IsNot Nothing AndAlso Not IsDBNull(Obj) Then
            Return CInt(Obj)
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Ritorna ID del primo punto vendita non esterno, non disattivato
    ''' </summary>
    ''' <returns>Ritorna -1 se non c'è un PV così definito</returns>
    Public Function GetItemID() As Integer

        Dim SQL As String
        Dim Obj As Object

        ' A store qualifies only if it is not an external warehouse and DataDisattivazione is
        ' 1900-01-01 (none) or still to come, as the SetDefault value of 2050-12-31.
        SQL = String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = 0 AND ({3} = '19000101' OR {3} > GETDATE())", "IDPV", "PuntoVendita", "FLMagEsterno", "DataDisattivazione")

        Obj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        ' Nothing or DBNull maps to -1, which GetItemCode() forwards unchanged.
        If Obj IsNot Nothing AndAlso Not IsDBNull(Obj) Then
            Return CInt(Obj)
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Ritorna il codice del primo punto vendita non esterno, non disattivato
    ''' </summary>
    ''' <returns>Ritorna stringa vuota se non c'è un PV così definito</returns>
    Public Overloads Function GetItemCode() As String
        ' When no store qualifies, -1 is handed to the ID-based overload, whose handling of that
        ' ID decides the result.
        Return GetItemCode(GetItemID())
    End Function

    ''' <summary>
    ''' Lettura punto vendita
    ''' </summary>
    ''' <param name="IDPV">ID del PV</param>
    ''' <returns>Ritorna i dati del punto vendita (valori di default se non trovato)</returns>
    Public Function GetItem(ByVal IDPV As Integer) As PuntoVendita

        Dim DR As System.Data.SqlClient.SqlDataReader
        Dim PV As PuntoVendita

        DR = _MSSqlServer.ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}", "viewPuntoVendita", "IDPV", IDPV), _DBConn, CommandBehavior.SingleResult, 360)

        PV = New PuntoVendita
        ' SetDefault runs before the read so that an IDPV with no row yields the default values,
        ' recognisable by ID = -1.
        PV.SetDefault()

        ' Only the first row is read; the numeric, date and boolean conversions below expect the
        ' view to supply non-null values for those columns.
        If DR.Read() Then
            PV.ID = CInt(DR("IDPV"))
            PV.IDClusterPrezzi = CInt(DR("IDClusterPrezzi"))
            PV.Codice = DR("Codice").ToString
            PV.Descrizione = DR("Descrizione").ToString
            PV.RagioneSociale = DR("RagioneSociale").ToString
            PV.CittaRegistroImprese = DR("CittaRegistroImprese").ToString
            PV.NumRegistrazioneCCIAA = DR("NumRegistrazioneCCIAA").ToString
            PV.CapitaleSociale = CDec(DR("CapitaleSociale"))
            PV.IndirizzoSede = DR("IndirizzoSede").ToString
            PV.CAPSede = DR("CAPSede").ToString
            PV.CittaSede = DR("CittaSede").ToString
            PV.ProvinciaSede = DR("ProvinciaSede").ToString
            PV.IDNazioneSede = CInt(DR("IDNazioneSede"))
            PV.PartitaIVA = DR("PartitaIVA").ToString
            PV.CodiceFiscale = DR("CodiceFiscale").ToString
            ' The unqualified address fields CAP, Indirizzo, Provincia, Citta and IDNazione come
            ' from the *Attivita columns, while the *Sede fields hold the separate
            ' registered-office address.
            PV.CAP = DR("CAPAttivita").ToString
            PV.Indirizzo = DR("IndirizzoAttivita").ToString
            PV.Provincia = DR("ProvinciaAttivita").ToString
            PV.Citta = DR("CittaAttivita").ToString
            PV.IDNazione = CInt(DR("IDNazioneAttivita"))
            ' Enum columns are read as small integers with CShort (CByte for
            ' CodChiusuraSettimanale) before the CType to the enum, so stored values must lie in
            ' the range of those types.
            PV.TPVariazioniCodVersione = CType(CShort(DR("TPVariazioniCodVersione")), Enumerati.PuntoVendita_VerTPVariazioni)
            PV.CodModelloCasse = CType(CShort(DR("CodModelloCasse")), Enumerati.PuntoVendita_CodModelloCasse)
            PV.CodModelloBilance = CType(CShort(DR("CodModelloBilance")), Enumerati.PuntoVendita_CodModelloBilance)
            PV.CodModelloEtichette = CType(CShort(DR("CodModelloEtichette")), Enumerati.PuntoVendita_CodModelloEtichette)
            PV.DataAttivazione = CDate(DR("DataAttivazione"))
            PV.DataDisattivazione = CDate(DR("DataDisattivazione"))
            PV.IndirizzoEMail = DR("IndirizzoEMail").ToString
            PV.MagEsterno = CBool(DR("FLMagEsterno"))
            PV.Deposito = CBool(DR("FLDeposito"))
            PV.ECommDataInvioVariazioni = CDate(DR("ECommDataInvioVariazioni"))
            PV.ECommDataRicezioneOrdini = CDate(DR("ECommDataRicezioneOrdini"))
            PV.FatturaPA_AbilitaExport = CBool(DR("FatturaPA_FLAbilitaExport"))
            PV.FatturaPA_IDNazione = CInt(DR("FatturaPA_IDNazione"))
            PV.FatturaPA_Codice = DR("FatturaPA_Codice").ToString
            PV.FatturaPA_RegimeFiscale = CType(CShort(DR("FatturaPA_CodRegimeFiscale")), Sydadex.Base.Enumerati.PuntoVendita_FatturaPA_RegimeFiscale)
            PV.FatturaPA_SiglaNazione = DR("FatturaPA_SiglaNazione").ToString
            PV.DocVendSuffissoDDT = DR("DocVendSuffissoDDT").ToString
            PV.DocVendSuffissoFattAcc = DR("DocVendSuffissoFattAcc").ToString
            PV.DocVendSuffissoFattDiff = DR("DocVendSuffissoFattDiff").ToString
            PV.DocVendSuffissoNotaCredito = DR("DocVendSuffissoNotaCredito").ToString
            ' The column is spelled DocVendSuffissoResoMerci while the field is
            ' DocVendSuffissoResoMerce; the stored-procedure parameters and GetSuffissoResoMerce
            ' use the column spelling.
            PV.DocVendSuffissoResoMerce = DR("DocVendSuffissoResoMerci").ToString
            PV.DocVendSuffissoPreventivo = DR("DocVendSuffissoPreventivo").ToString
            ' SiglaNazioneSede and FatturaPA_SiglaNazione are filled here from the view but are
            ' not among the parameters of AddItem or UpdItem.
            PV.SiglaNazioneSede = DR("SiglaNazioneSede").ToString
            PV.CorrispettiviVentilazioneIVA = CBool(DR("FLCorrispettiviVentilazioneIVA"))
            PV.CodChiusuraSettimanale = CType(CByte(DR("CodChiusuraSettimanale")), [Shared].DateFunction.WeekDays)
            ' TimeStampCol is kept as a raw Object with no conversion, so it can be handed back
            ' unchanged to UpdItem and DelItem.
            PV.TimeStamp = DR("TimeStampCol")
        End If

        ' The reader is closed before returning, whether or not a row was found.
        DR.Close()

        Return PV

    End Function

    ''' <summary>
    ''' Value type holding one store record; assigning it copies every field, which is why AddItem
    ''' and UpdItem take it ByRef to write the new ID and TimeStamp into the caller's variable. A
    ''' freshly declared instance has Nothing strings and zero numbers, not the -1 sentinels, until
    ''' SetDefault is called.
    ''' </summary>
    Public Structure PuntoVendita

        ''' <summary>
        ''' -1 means the record has no stored row yet; AddItem replaces it with the generated IDPV,
        ''' and UpdItem and DelItem send it to select the row.
        ''' </summary>
        Public ID As Integer
        Public IDClusterPrezzi As Integer
        Public Codice As String
        Public CodChiusuraSettimanale As [Shared].DateFunction.WeekDays
        Public Descrizione As String
        Public RagioneSociale As String
        Public CittaRegistroImprese As String
        Public NumRegistrazioneCCIAA As String
        Public CapitaleSociale As Decimal
        Public IndirizzoSede As String
        Public CAPSede As String
        Public CittaSede As String
        Public ProvinciaSede As String
        ''' <summary>
        ''' -1 means no country chosen; CheckItem rejects it when electronic-invoice export is
        ''' enabled.
        ''' </summary>
        Public IDNazioneSede As Integer
        Public PartitaIVA As String
        Public CodiceFiscale As String
        Public CAP As String
        Public Indirizzo As String
        Public Provincia As String
        Public Citta As String
        Public IDNazione As Integer
        Public TPVariazioniCodVersione As Enumerati.PuntoVendita_VerTPVariazioni
        Public CodModelloCasse As Enumerati.PuntoVendita_CodModelloCasse
        Public CodModelloBilance As Enumerati.PuntoVendita_CodModelloBilance
        Public CodModelloEtichette As Enumerati.PuntoVendita_CodModelloEtichette
        ''' <summary>
        ''' DataAttivazione, DataDisattivazione and CorrispettiviVentilazioneIVA are read by GetItem
        ''' but are not passed by AddItem or UpdItem.
        ''' </summary>
        Public DataAttivazione As Date
        Public DataDisattivazione As Date
        Public IndirizzoEMail As String
        Public MagEsterno As Boolean
        Public Deposito As Boolean
        Public ECommDataInvioVariazioni As Date
        Public ECommDataRicezioneOrdini As Date
        Public FatturaPA_AbilitaExport As Boolean
        ''' <summary>
        ''' -1 means unset; CheckItem returns FatturaPA_NazioneRichiesta for it when export is on.
        ''' </summary>
        Public FatturaPA_IDNazione As Integer
        ''' <summary>
        ''' CheckItem requires exactly seven characters after trimming when export is on.
        ''' </summary>
        Public FatturaPA_Codice As String
        Public FatturaPA_RegimeFiscale As Sydadex.Base.Enumerati.PuntoVendita_FatturaPA_RegimeFiscale
        Public DocVendSuffissoDDT As String
        Public DocVendSuffissoFattAcc As String
        Public DocVendSuffissoFattDiff As String
        Public DocVendSuffissoNotaCredito As String
        Public DocVendSuffissoResoMerce As String
        Public DocVendSuffissoPreventivo As String

        Public CorrispettiviVentilazioneIVA As Boolean

        Public FatturaPA_SiglaNazione As String
        ''' <summary>
        ''' CheckItem calls Equals on this field directly, so it needs a non-Nothing value, as
        ''' SetDefault or GetItem provide.
        ''' </summary>
        Public SiglaNazioneSede As String

        'Strutture da non considerare nel passaggio a SP
        Public TimeStamp As Object

        ''' <summary>
        ''' Puts every field into its "empty" state: -1 for IDs, empty strings, 1900-01-01 for
        ''' unused dates, and fixed enum members for the device models.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1
            IDClusterPrezzi = -1
            Codice = String.Empty
            CodChiusuraSettimanale = 0
            Descrizione = String.Empty
            RagioneSociale = String.Empty
            CittaRegistroImprese = String.Empty
            NumRegistrazioneCCIAA = String.Empty
            CapitaleSociale = 0
            IndirizzoSede = String.Empty
            CAPSede = String.Empty
            CittaSede = String.Empty
            ProvinciaSede = String.Empty
            IDNazioneSede = -1
            PartitaIVA = String.Empty
            CodiceFiscale = String.Empty
            CAP = String.Empty
            Indirizzo = String.Empty
            Provincia = String.Empty
            Citta = String.Empty
            IDNazione = -1
            TPVariazioniCodVersione = 0
            CodModelloCasse = Enumerati.PuntoVendita_CodModelloCasse.GeneratoreSW3
            CodModelloBilance = Enumerati.PuntoVendita_CodModelloBilance.Nessuna
            CodModelloEtichette = Enumerati.PuntoVendita_CodModelloEtichette.Nessuno
            IndirizzoEMail = String.Empty
            MagEsterno = False
            Deposito = False
            ' 1900-01-01 is the same "no date" value that GetItemID() tests as '19000101' for
            ' DataDisattivazione.
            ECommDataInvioVariazioni = #1/1/1900#
            ECommDataRicezioneOrdini = #1/1/1900#
            FatturaPA_AbilitaExport = False
            FatturaPA_IDNazione = -1
            ' Seven characters long, so it already passes CheckItem's length test.
            FatturaPA_Codice = "0000000"
            ' 0 makes CheckItem return FatturaPA_RegimeFiscaleErrato when electronic-invoice
            ' export is on, so a real regime has to be chosen first.
            FatturaPA_RegimeFiscale = 0
            DocVendSuffissoDDT = String.Empty
            DocVendSuffissoFattAcc = String.Empty
            DocVendSuffissoFattDiff = String.Empty
            DocVendSuffissoNotaCredito = String.Empty
            DocVendSuffissoResoMerce = String.Empty
            DocVendSuffissoPreventivo = String.Empty
            FatturaPA_SiglaNazione = String.Empty
            SiglaNazioneSede = String.Empty
            CorrispettiviVentilazioneIVA = False
            TimeStamp = Nothing
            DataAttivazione = #1/1/1900#
            DataDisattivazione = #12/31/2050#

        End Sub

    End Structure

    ''' <summary>
    ''' Inserimento punto vendita
    ''' </summary>
    ''' <param name="Item">Variabile (passaggio per riferimento) che contiene i dati del punto vendita (ID e TimeStamp vengono aggiornati)</param>
    Public Sub AddItem(ByRef Item As PuntoVendita)

        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc

        ' The constructor names @TimeStampCol and @IDPV, the two entries given the placeholder
        ' values Nothing and -1 at the end of the list; after execution, Item takes IDFieldValue
        ' and TimeStampFieldValue.
        SP = New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspInsPuntoVendita", "@TimeStampCol", "@IDPV") With {.ParamNames = New String() _
            {"@IDClusterPrezzi", _
            "@Codice", _
            "@CodChiusuraSettimanale", _
            "@RagioneSociale", _
            "@CittaRegistroImprese", _
            "@NumRegistrazioneCCIAA", _
            "@CapitaleSociale", _
            "@IndirizzoSede", _
            "@CAPSede", _
            "@CittaSede", _
            "@ProvinciaSede", _
            "@IDNazioneSede", _
            "@PartitaIVA", _
            "@CodiceFiscale", _
            "@CAPAttivita", _
            "@IndirizzoAttivita", _
            "@ProvinciaAttivita", _
            "@CittaAttivita", _
            "@IDNazioneAttivita", _
            "@Descrizione", _
            "@TPVariazioniCodVersione", _
            "@CodModelloCasse", _
            "@CodModelloBilance", _
            "@CodModelloEtichette", _
            "@IndirizzoEMail", _
            "@FLMagEsterno", _
            "@FLDeposito", _
            "@ECommDataInvioVariazioni", _
            "@ECommDataRicezioneOrdini", _
            "@FatturaPA_FLAbilitaExport", _
            "@FatturaPA_IDNazione", _
            "@FatturaPA_Codice", _
            "@FatturaPA_CodRegimeFiscale", _
            "@DocVendSuffissoDDT", _
            "@DocVendSuffissoFattAcc", _
            "@DocVendSuffissoFattDiff", _
            "@DocVendSuffissoNotaCredito", _
            "@DocVendSuffissoResoMerci", _
            "@DocVendSuffissoPreventivo", _
            "@TimeStampCol", _
            "@IDPV" _
            }, _
            .ParamValues = New Object() _
            {Item.IDClusterPrezzi, _
            Item.Codice, _
            Item.CodChiusuraSettimanale.ToString("D"), _
            Item.RagioneSociale, _
            Item.CittaRegistroImprese, _
            Item.NumRegistrazioneCCIAA, _
            Item.CapitaleSociale, _
            Item.IndirizzoSede, _
            Item.CAPSede, _
            Item.CittaSede, _
            Item.ProvinciaSede, _
            Item.IDNazioneSede, _
            Item.PartitaIVA, _
            Item.CodiceFiscale, _
            Item.CAP, _
            Item.Indirizzo, _
            Item.Provincia, _
            Item.Citta, _
            Item.IDNazione, _
            Item.Descrizione, _
            Item.TPVariazioniCodVersione, _
            Item.CodModelloCasse.ToString("D"), _
            Item.CodModelloBilance.ToString("D"), _
            Item.CodModelloEtichette.ToString("D"), _
            Item.IndirizzoEMail, _
            Item.MagEsterno, _
            Item.Deposito, _
            Item.ECommDataInvioVariazioni, _
            Item.ECommDataRicezioneOrdini, _
            Item.FatturaPA_AbilitaExport, _
            Item.FatturaPA_IDNazione, _
            Item.FatturaPA_Codice, _
            Item.FatturaPA_RegimeFiscale.ToString("D"), _
            Item.DocVendSuffissoDDT, _
            Item.DocVendSuffissoFattAcc, _
            Item.DocVendSuffissoFattDiff, _
            Item.DocVendSuffissoNotaCredito, _
            Item.DocVendSuffissoResoMerce, _
            Item.DocVendSuffissoPreventivo, _
            Nothing, -1 _
          }}

        ' ToString("D") in the list above sends enums as their decimal value, e.g. a member with
        ' value 2 goes as "2". An exception here skips both the write-back and the log.
        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, Sydadex.DB.SqlServer.MSSqlServer.ReturnValueType.None, 360)

        ' Because Item is ByRef, the caller's own variable receives the new ID and TimeStamp; a
        ' copy made before the call keeps ID -1.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue

        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Informational, [Shared].Log.LoggerType.File, "PuntiVendita AddItem", SP.ParamNames, SP.ParamValues, Nothing)

    End Sub

    ''' <summary>
    ''' Aggiornamento punto vendita
    ''' </summary>
    ''' <param name="Item">Variabile (passaggio per riferimento) che contiene i dati del punto vendita (TimeStamp viene aggiornato)</param>
    Public Sub UpdItem(ByRef Item As PuntoVendita)

        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc

        ' No ID name is given because the row already has its IDPV; @TimeStampCol, whose value
        ' slot is Nothing, is the parameter named for reading back the new timestamp.
        SP = New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspUpdPuntoVendita", "@TimeStampCol", Nothing) With {.ParamNames = New String() _
            {"@IDPV", _
            "@IDClusterPrezzi", _
            "@Codice", _
            "@CodChiusuraSettimanale", _
            "@RagioneSociale", _
            "@CittaRegistroImprese", _
            "@NumRegistrazioneCCIAA", _
            "@CapitaleSociale", _
            "@IndirizzoSede", _
            "@CAPSede", _
            "@CittaSede", _
            "@ProvinciaSede", _
            "@IDNazioneSede", _
            "@PartitaIVA", _
            "@CodiceFiscale", _
            "@CAPAttivita", _
            "@IndirizzoAttivita", _
            "@ProvinciaAttivita", _
            "@CittaAttivita", _
            "@IDNazioneAttivita", _
            "@Descrizione", _
            "@TPVariazioniCodVersione", _
            "@CodModelloCasse", _
            "@CodModelloBilance", _
            "@CodModelloEtichette", _
            "@IndirizzoEMail", _
            "@FLMagEsterno", _
            "@FLDeposito", _
            "@ECommDataInvioVariazioni", _
            "@ECommDataRicezioneOrdini", _
            "@FatturaPA_FLAbilitaExport", _
            "@FatturaPA_IDNazione", _
            "@FatturaPA_Codice", _
            "@FatturaPA_CodRegimeFiscale", _
            "@DocVendSuffissoDDT", _
            "@DocVendSuffissoFattAcc", _
            "@DocVendSuffissoFattDiff", _
            "@DocVendSuffissoNotaCredito", _
            "@DocVendSuffissoResoMerci", _
            "@DocVendSuffissoPreventivo", _
            "@OriginalTimeStampCol", _
            "@TimeStampCol" _
        }, _
        .ParamValues = New Object() _
            {Item.ID, _
            Item.IDClusterPrezzi, _
            Item.Codice, _
            Item.CodChiusuraSettimanale.ToString("D"), _
            Item.RagioneSociale, _
            Item.CittaRegistroImprese, _
            Item.NumRegistrazioneCCIAA, _
            Item.CapitaleSociale, _
            Item.IndirizzoSede, _
            Item.CAPSede, _
            Item.CittaSede, _
            Item.ProvinciaSede, _
            Item.IDNazioneSede, _
            Item.PartitaIVA, _
            Item.CodiceFiscale, _
            Item.CAP, _
            Item.Indirizzo, _
            Item.Provincia, _
            Item.Citta, _
            Item.IDNazione, _
            Item.Descrizione, _
            Item.TPVariazioniCodVersione, _
            Item.CodModelloCasse.ToString("D"), _
            Item.CodModelloBilance.ToString("D"), _
            Item.CodModelloEtichette.ToString("D"), _
            Item.IndirizzoEMail, _
            Item.MagEsterno, _
            Item.Deposito, _
            Item.ECommDataInvioVariazioni, _
            Item.ECommDataRicezioneOrdini, _
            Item.FatturaPA_AbilitaExport, _
            Item.FatturaPA_IDNazione, _
            Item.FatturaPA_Codice, _
            Item.FatturaPA_RegimeFiscale.ToString("D"), _
            Item.DocVendSuffissoDDT, _
            Item.DocVendSuffissoFattAcc, _
            Item.DocVendSuffissoFattDiff, _
            Item.DocVendSuffissoNotaCredito, _
            Item.DocVendSuffissoResoMerce, _
            Item.DocVendSuffissoPreventivo, _
            Item.TimeStamp, _
            Nothing _
        }}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, Sydadex.DB.SqlServer.MSSqlServer.ReturnValueType.None, 360)

        ' Without this, the next UpdItem or DelItem on the same variable would send the TimeStamp
        ' from before this update.
        Item.TimeStamp = SP.TimeStampFieldValue

        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Informational, [Shared].Log.LoggerType.File, "PuntiVendita UpdItem", SP.ParamNames, SP.ParamValues, Nothing)

    End Sub

    ''' <summary>
    ''' Cancellazione punto vendita
    ''' </summary>
    ''' <param name="Item">Variabile (passaggio per riferimento) che contiene l'ID del punto vendita</param>
    Public Sub DelItem(ByRef Item As PuntoVendita)

        Dim SP As Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc

        SP = New Sydadex.DB.SqlServer.MSSqlServer.SqlDBStoredProc("uspDelPuntoVendita", Nothing, Nothing) With {.ParamNames = New String() _
            {"@IDPV",
             "@TimeStampCol"},
        .ParamValues = New Object() _
            {Item.ID,
             Item.TimeStamp
            }}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, Sydadex.DB.SqlServer.MSSqlServer.ReturnValueType.None, 360)

        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Informational, [Shared].Log.LoggerType.File, "PuntiVendita DelItem", SP.ParamNames, SP.ParamValues, Nothing)

    End Sub

    ''' <summary>
    ''' Controlla l'integrità del punto vendita
    ''' </summary>
    ''' <param name="Item">Passaggio per riferimento dell'item da controllare</param>
    ''' <returns>Restituisce il risultato del controllo</returns>
    Public Function CheckItem(ByRef Item As PuntoVendita, ByVal GestioneFatturaElettronicaAttiva As Boolean) As Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult

        If String.IsNullOrEmpty(Item.Codice) Then
            Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.CodiceMancante
        End If

        If CheckUniqueItemCod(Item.Codice, Item.ID) = False Then
            Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.CodicePresente
        End If

        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.DescrizioneMancante
        End If

        If [Shared].Stringhe.EMailAddressISOK(Item.IndirizzoEMail, False) = False Then
            Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.EMailKO
        End If

        'Se la gestione fattura elettronica è attiva, non consento l'inserimento di dati obbligatori incompleti
        If GestioneFatturaElettronicaAttiva AndAlso Item.FatturaPA_AbilitaExport Then
            ' Each missing piece of the registered-office address gives the same
            ' FatturaPA_IndirizzoRichiesto result; Trim makes blank-only values count as missing.
            If String.IsNullOrEmpty(Item.IndirizzoSede.Trim) Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto
            If String.IsNullOrEmpty(Item.CAPSede.Trim) Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto
            If String.IsNullOrEmpty(Item.CittaSede.Trim) Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto
            If Item.IDNazioneSede = -1 Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto
            ' The province is required only for an Italian registered office, judged by a
            ' case-sensitive Equals of SiglaNazioneSede with "IT".
            If Item.SiglaNazioneSede.Equals("IT") AndAlso String.IsNullOrEmpty(Item.ProvinciaSede.Trim) Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_IndirizzoRichiesto
            If Item.FatturaPA_IDNazione = -1 Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_NazioneRichiesta
            If String.IsNullOrEmpty(Item.FatturaPA_Codice.Trim) Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_CodiceMancante
            ' Length is counted after Trim: " ABC1234 " passes with 7, while "ABC123" has 6 and
            ' gives FatturaPA_CodiceErrato.
            If Item.FatturaPA_Codice.Trim.Length <> 7 Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_CodiceErrato
            If Item.FatturaPA_RegimeFiscale = 0 Then Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.FatturaPA_RegimeFiscaleErrato
        End If

        Return Sydadex.Base.Enumerati.PuntoVendita_CheckItemResult.Ok

    End Function

    ''' <summary>
    ''' Writes one column with a plain UPDATE and a 30-second timeout, outside the stored
    ''' procedures, so no TimeStamp is sent or returned, and a PuntoVendita already in memory keeps
    ''' its old value for this field.
    ''' </summary>
    Public Sub SetECommDataRicezioneOrdini(ByVal IDPV As Integer, ByVal Data As DateTime)

        ' The date goes in as yyyyMMdd HH:mm:ss, the unseparated form SQL Server reads regardless
        ' of language settings; milliseconds are dropped.
        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = '{2:yyyyMMdd HH:mm:ss}' WHERE {3} = {4}", _
                                                  "PuntoVendita", _
                                                  "ECommDataRicezioneOrdini", _
                                                  Data, _
                                                "IDPV", IDPV), _
                                    _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Same pattern as SetECommDataRicezioneOrdini, applied to the ECommDataInvioVariazioni column.
    ''' </summary>
    Public Sub SetECommDataInvioVariazioni(ByVal IDPV As Integer, ByVal Data As DateTime)

        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = '{2:yyyyMMdd HH:mm:ss}' WHERE {3} = {4}", _
                                                  "PuntoVendita", _
                                                  "ECommDataInvioVariazioni", _
                                                  Data, _
                                                "IDPV", IDPV), _
                                    _DBConn, 30)

    End Sub

    ''' <summary>
    ''' UltimaDataImportDocVend is not part of the PuntoVendita structure and is read and written
    ''' only through this pair of methods; the IDPV is expected to match a row.
    ''' </summary>
    Public Function GetUltimaDataImportDocVend(ByVal IDPV As Integer) As Date

        Return CDate(_MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", "UltimaDataImportDocVend", "PuntoVendita", "IDPV", IDPV), _DBConn))

    End Function

    Public Sub SetUltimaDataImportDocVend(ByVal IDPV As Integer, ByVal Data As Date)

        ' Unlike the ECommData setters, the format keeps milliseconds (.fff), so a time ending in
        ' .250 is written with its .250.
        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = '{2:yyyyMMdd HH:mm:ss.fff}' WHERE {3} = {4}", "PuntoVendita", "UltimaDataImportDocVend", Data, "IDPV", IDPV), _DBConn, 30)

    End Sub

    Public Function GetFatturaPA_ProgressivoInvio(ByVal IDPV As Integer) As Integer

        ' Reads the counter as stored; nothing here advances it.
        Return CInt(_MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", "FatturaPA_ProgressivoInvio", "PuntoVendita", "IDPV", IDPV), _DBConn))

    End Function

    Public Function UpdFatturaPA_ProgressivoInvio(ByVal IDPV As Integer, ByVal ProgressivoInvio As Integer) As Integer

        ' Writes the given value as is and returns what ExecuteNonQuery reports; any increment is
        ' computed by the caller, e.g. 41 read by GetFatturaPA_ProgressivoInvio and 42 written
        ' here.
        Return _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", "PuntoVendita", "FatturaPA_ProgressivoInvio", ProgressivoInvio, "IDPV", IDPV), _DBConn, 30)

    End Function

    Public Function GetCodModelloCasse(ByVal IDPV As Integer) As Enumerati.PuntoVendita_CodModelloCasse

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _
                                                      "CodModelloCasse", _
                                                      "PuntoVendita", _
                                                      "IDPV", IDPV), _DBConn)

        ' A NULL value or no result falls back to 0 rather than the GeneratoreSW3 member that
        ' SetDefault chooses; a stored value goes through CShort, the same width GetItem uses.
        If Obj IsNot Nothing AndAlso Not IsDBNull(Obj) Then
            Return CShort(Obj)
        Else
            Return 0
        End If


    End Function

    Public Function GetPartitaIVA(ByVal IDPV As Integer) As String

        ' The scalar result is turned into text with ToString directly, so the IDPV has to match a
        ' row.
        Return (_MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _
                                                      "PartitaIVA", _
                                                      "PuntoVendita", _
                                                      "IDPV", IDPV), _DBConn)).ToString

    End Function

    ''' <summary>
    ''' Overridable so a subclass can supply suffixes differently; returns the trimmed
    ''' DocVendSuffissoDDT, or an empty string for no row or NULL. The getters that follow repeat
    ''' this pattern, each for its own column.
    ''' </summary>
    Public Overridable Function GetSuffissoDDT(ByVal IDPV As Integer) As String

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "DocVendSuffissoDDT", "PuntoVendita", "IDPV", IDPV), _DBConn)

        If Obj Is Nothing OrElse IsDBNull(Obj) Then Return String.Empty Else Return Obj.ToString.Trim

    End Function

    Public Overridable Function GetSuffissoFattAcc(ByVal IDPV As Integer) As String

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "DocVendSuffissoFattAcc", "PuntoVendita", "IDPV", IDPV), _DBConn)

        If Obj Is Nothing OrElse IsDBNull(Obj) Then Return String.Empty Else Return Obj.ToString.Trim

    End Function

    Public Overridable Function GetSuffissoFattDiff(ByVal IDPV As Integer) As String

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "DocVendSuffissoFattDiff", "PuntoVendita", "IDPV", IDPV), _DBConn)

        If Obj Is Nothing OrElse IsDBNull(Obj) Then Return String.Empty Else Return Obj.ToString.Trim

    End Function

    Public Overridable Function GetSuffissoNotaCredito(ByVal IDPV As Integer) As String

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "DocVendSuffissoNotaCredito", "PuntoVendita", "IDPV", IDPV), _DBConn)

        If Obj Is Nothing OrElse IsDBNull(Obj) Then Return String.Empty Else Return Obj.ToString.Trim

    End Function

    Public Overridable Function GetSuffissoResoMerce(ByVal IDPV As Integer) As String

        Dim Obj As Object

        ' Reads DocVendSuffissoResoMerci, the column spelling, although the method and field say
        ' ResoMerce.
        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "DocVendSuffissoResoMerci", "PuntoVendita", "IDPV", IDPV), _DBConn)

        If Obj Is Nothing OrElse IsDBNull(Obj) Then Return String.Empty Else Return Obj.ToString.Trim

    End Function

    Public Overridable Function GetSuffissoPreventivo(ByVal IDPV As Integer) As String

        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "DocVendSuffissoPreventivo", "PuntoVendita", "IDPV", IDPV), _DBConn)

        If Obj Is Nothing OrElse IsDBNull(Obj) Then Return String.Empty Else Return Obj.ToString.Trim

    End Function

    Public Function IsMagEsterno(ByVal IDPV As Integer) As Boolean
        Dim Obj As Object

        Obj = _MSSqlServer.ExecuteScalar(String.Format("SELECT TOP 1 {0} FROM {1} WHERE {2} = {3}", "FLMagEsterno", "PuntoVendita", "IDPV", IDPV), _DBConn)

        ' True only when the row exists and FLMagEsterno is non-null and converts to True; a
        ' missing IDPV reads as not external.
        Return Not (Obj Is Nothing OrElse IsDBNull(Obj)) AndAlso CBool(Obj)
    End Function

End Class
