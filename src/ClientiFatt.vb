' Reads, writes and validates billing-customer records in the ClienteFatturazione table. GetItem
' loads one row from viewClienteFatturazione into a ClienteFatt structure, and AddItem, UpdItem
' and DelItem change rows through the stored procedures uspInsClienteFatt, uspUpdClienteFatt and
' uspDelClienteFatt. The usual order is to fill a ClienteFatt from SetDefault or GetItem, pass it
' to CheckItem, then save it with AddItem or UpdItem. Each write sends back a TimeStampCol value,
' and that value must stay on the item because the next update or delete sends it again. The
' portal password is encoded before it is saved, decoded when it is read, and replaced by "***" in
' the logs.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared

''' <summary>
''' Inherits from the base class that receives the table, view, ID-column and code-column names, and
''' provides CheckUniqueItemCod, which CheckItem calls.
''' </summary>
Public Class ClientiFatt
    Inherits AnagBaseItemWithIntIDAndStrCode

    ''' <summary>
    ''' Returns True when no other row in ClienteFatturazione has the same trimmed VAT number. For
    ''' example, with value "AB'C" and ItemID 5, the SQL built is WHERE PartitaIVA = 'AB''C' AND
    ''' IDClienteFatt &lt;&gt; 5, so the row being edited does not count against itself.
    ''' </summary>
    Private Function ControllaPartitaIVAUnivoca(ByVal PartitaIVA As String, ByVal ItemID As Integer) As Boolean

        Dim SQL As String

        ' Single quotes are doubled so the value stays inside the SQL string literal. ItemID -1
        ' marks an unsaved item, so no exclusion clause is added.
        SQL = String.Format("Select COUNT(*) FROM {0} WHERE {1} = '{2}'{3}", _
                            "ClienteFatturazione", "PartitaIVA", PartitaIVA.Trim.Replace("'", "''"), _
                            If(ItemID = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDClienteFatt", ItemID)))

        ' COUNT(*) is converted with CInt. Any match, even one, makes the result False.
        Return CInt(_MSSqlServer.ExecuteScalar(SQL, _DBConn)) = 0

    End Function

    ''' <summary>
    ''' Same check as ControllaPartitaIVAUnivoca, but on the CodiceFiscale column: True means the
    ''' trimmed fiscal code appears on no other row.
    ''' </summary>
    Private Function ControllaCodiceFiscaleUnivoco(ByVal CodiceFiscale As String, ByVal ItemID As Integer) As Boolean

        Dim SQL As String

        SQL = String.Format("Select COUNT(*) FROM {0} WHERE {1} = '{2}'{3}", _
                            "ClienteFatturazione", "CodiceFiscale", CodiceFiscale.Trim.Replace("'", "''"), _
                            If(ItemID = -1, String.Empty, String.Format(" AND {0} <> {1}", "IDClienteFatt", ItemID)))

        Return CInt(_MSSqlServer.ExecuteScalar(SQL, _DBConn)) = 0

    End Function

    ''' <summary>
    ''' Recupera l'ID che corrisponde al parametri (siano essi Partita IVA o Codice Fiscale)
    ''' </summary>
    Public Function GetItemID(ByVal PartitaIVA As String, ByVal CodiceFiscale As String) As Integer

        ' -1 is the "not found" value returned to the caller, and it is also the condition that
        ' allows the fiscal-code fallback below.
        Dim IDClienteFatt As Integer = -1
        Dim Result As Object

        ' The VAT number is looked up first and wins when it matches. Unlike the uniqueness
        ' checks, the value is used as given, without Trim.
        If Not String.IsNullOrEmpty(PartitaIVA) Then

            Result = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", _
                                                              "IDClienteFatt", "ClienteFatturazione", "PartitaIVA", PartitaIVA.Replace("'", "''")), _
                                                _DBConn)

            ' No matching row gives Nothing and a NULL column gives DBNull, and both map to -1.
            If Result Is Nothing OrElse IsDBNull(Result) Then
                IDClienteFatt = -1
            Else
                IDClienteFatt = CInt(Result)
            End If

        End If

        ' The fiscal code is tried only when the VAT number is empty or found no row. For example,
        ' if the VAT number is empty and the fiscal code matches ID 12, the method returns 12. If
        ' neither matches, it returns -1.
        If IDClienteFatt = -1 AndAlso Not String.IsNullOrEmpty(CodiceFiscale) Then

            Result = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'", _
                                                              "IDClienteFatt", "ClienteFatturazione", "CodiceFiscale", CodiceFiscale.Replace("'", "''")), _
                                                _DBConn)

            If Result Is Nothing OrElse IsDBNull(Result) Then
                IDClienteFatt = -1
            Else
                IDClienteFatt = CInt(Result)
            End If

        End If

        Return IDClienteFatt

    End Function

    ''' <summary>
    ''' Loads one customer by ID from the view, which also supplies display columns that are not in
    ''' the table, such as Nominativo and SiglaNazione.
    ''' </summary>
    Public Function GetItem(ByVal IDClienteFatt As Integer) As ClienteFatt

        Dim drItem As SqlClient.SqlDataReader
        Dim _Item As ClienteFatt

        drItem = _MSSqlServer.ExecuteReader(String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                                          "viewClienteFatturazione", "IDClienteFatt", IDClienteFatt), _
                                            _DBConn, CommandBehavior.SingleResult, 360)

        ' Defaults are applied before reading, so a missing ID gives back a fully initialised item
        ' with ID -1 instead of an error. Callers can detect this by checking ID = -1.
        _Item = New ClienteFatt
        _Item.SetDefault()

        If drItem.Read Then
            ' Columns mapped with ToString turn DBNull into an empty string. Columns assigned
            ' directly depend on implicit conversion, so a NULL in one of them would fail the
            ' conversion.
            _Item.ID = drItem("IDClienteFatt")
            _Item.Codice = drItem("Codice").ToString
            _Item.Descrizione = drItem("Descrizione").ToString
            _Item.RagioneSociale = drItem("RagioneSociale").ToString
            _Item.Cognome = drItem("Cognome").ToString
            _Item.Indirizzo = drItem("Indirizzo").ToString
            _Item.Citta = drItem("Citta").ToString
            _Item.Provincia = drItem("Provincia").ToString
            _Item.CAP = drItem("CAP").ToString
            _Item.IDNazione = drItem("IDNazione")
            _Item.PartitaIVA = drItem("PartitaIVA").ToString
            _Item.CodiceFiscale = drItem("CodiceFiscale").ToString
            _Item.Telefono = drItem("Telefono").ToString
            _Item.Telefono2 = drItem("Telefono2").ToString
            _Item.Telefono3 = drItem("Telefono3").ToString
            _Item.IndirizzoEMail = drItem("IndirizzoEMail").ToString
            _Item.Nota = drItem("Nota").ToString

            _Item.IDAssortimentoArt = drItem("IDAssortimentoArt")
            _Item.IDSchemaPagClienteFatt = drItem("IDSchemaPagClienteFatt")
            _Item.IDClusterPrezzi = drItem("IDClusterPrezzi")
            _Item.CodPrezzo = drItem("CodPrezzo")
            _Item.ScontoPerc = drItem("ScontoPerc").ToString
            _Item.SoloOrdini = drItem("FLSoloOrdini")
            _Item.ExportListinoArt = drItem("FLExportListinoArt")

            ' Enum columns arrive as numbers, are converted with CShort, and are then cast to the
            ' enum type. A stored number with no matching enum member is still accepted as-is.
            _Item.FatturaPA_CodTipo = CType(CShort(drItem("FatturaPA_CodTipo")), ClienteFatt_FatturaPA_Tipo)
            _Item.FatturaPA_IDNazione = drItem("FatturaPA_IDNazione")
            _Item.FatturaPA_Codice = drItem("FatturaPA_Codice").ToString
            _Item.FatturaPA_EsigibilitaIVA = CType(CShort(drItem("FatturaPA_CodEsigibilitaIVA")), ClienteFatt_FatturaPA_EsigibilitaIVA)
            _Item.FatturaPA_IndirizzoPEC = drItem("FatturaPA_IndirizzoPEC").ToString
            _Item.PortaleB2B_FLEnable = drItem("Portale_FLEnable")
            ' Decoding uses the same key string that AddItem and UpdItem pass to Stringhe.Encode.
            ' If the key changes in one place and not the others, saved passwords can no longer be
            ' read back.
            _Item.PortaleB2B_Password = Stringhe.Decode(drItem("Portale_Password").ToString, "YOUR-STRING-CRYPT-KEY")
            _Item.PortaleB2B_CodLingua = CType(CShort(drItem("Portale_CodLingua")), Lingua)


            _Item.IDPrioritaOrdini = drItem("IDPrioritaOrdini")

            _Item.DocVendExport_CodTipo = CType(CShort(drItem("DocVendExport_CodTipo")), ClienteFatt_TipoFileExportDocVend)
            _Item.DocVendExport_Path = drItem("DocVendExport_Path").ToString
            _Item.DocVendExport_IDArtTipoCodAlt = drItem("DocVendExport_IDArtTipoCodAlt")

            _Item.PrezziNettoIVA = drItem("FLPrezziNettoIVA")
            _Item.DocVendCreaNoteRif = drItem("FLDocVendCreaNoteRif")
            _Item.CodTipoStampaDDT = CType(CShort(drItem("CodTipoStampaDDT")), ClienteFatt_TipoStampaDDT)

            _Item.InfoExport = drItem("InfoExport").ToString

            _Item.IDAgente = drItem("IDAgente")

            _Item.NotaAllergie = drItem("NotaAllergie").ToString
            _Item.NotaDocVend = drItem("NotaDocVend").ToString

            _Item.Nota = drItem("Nota").ToString

            ' The TimeStampCol value read here is what UpdItem sends as @OriginalTimeStampCol and
            ' what DelItem sends as @TimeStampCol.
            _Item.TimeStamp = drItem("TimeStampCol")

            ' VISTA
            _Item.Nominativo = drItem("Nominativo").ToString
            ' SiglaNazione comes only from the view. CheckItem compares it with "IT" to choose the
            ' Italian or foreign rules, so an item that was not loaded through GetItem has it
            ' empty and gets the foreign rules.
            _Item.SiglaNazione = drItem("SiglaNazione").ToString
            _Item.FatturaPA_SiglaNazione = drItem("FatturaPA_SiglaNazione").ToString
            _Item.CodClusterPrezzi = drItem("CodClusterPrezzi").ToString

        End If

        ' The reader must be closed before the same connection can run another command. With a
        ' single read, at most one row is mapped.
        drItem.Close()

        Return _Item

    End Function

    ''' <summary>
    ''' Item is passed ByRef because ClienteFatt is a structure; without ByRef the new ID and
    ''' timestamp would be written to a copy and lost to the caller.
    ''' </summary>
    Public Sub AddItem(ByRef Item As ClienteFatt)

        Dim SPParams As MSSqlServer.SqlDBStoredProc

        ' The two names after the procedure name are the parameters whose returned values are read
        ' back below, as TimeStampFieldValue and IDFieldValue.
        SPParams = New MSSqlServer.SqlDBStoredProc("uspInsClienteFatt", _
                                                   "@TimeStampCol", "@IDClienteFatt")

        ' Names and values are matched by position. Any parameter added or removed here needs the
        ' same change at the same index in ParamValues.
        SPParams.ParamNames = New String() {"@Codice", "@Descrizione", _
                                            "@RagioneSociale", "@Cognome", _
                                            "@Indirizzo", "@Citta", "@Provincia", _
                                            "@CAP", "@IDNazione", "@PartitaIVA", _
                                            "@CodiceFiscale", "@Telefono", _
                                            "@Telefono2", "@Telefono3", "@IndirizzoEMail", _
                                            "@IDAssortimentoArt", "@IDSchemaPagClienteFatt", _
                                            "@IDClusterPrezzi", _
                                            "@CodPrezzo", "@ScontoPerc", _
                                            "@FLSoloOrdini", "@FLExportListinoArt", _
                                            "@FatturaPA_CodTipo", "@FatturaPA_IDNazione", _
                                            "@FatturaPA_Codice", _
                                            "@FatturaPA_CodEsigibilitaIVA", "@FatturaPA_IndirizzoPEC", _
                                            "@Portale_FLEnable", "@Portale_Password", _
                                            "@Portale_CodLingua", _
                                            "@IDPrioritaOrdini", _
                                            "@DocVendExport_CodTipo", "@DocVendExport_Path", _
                                            "@DocVendExport_IDArtTipoCodAlt", _
                                            "@FLPrezziNettoIVA", "@FLDocVendCreaNoteRif", "@CodTipoStampaDDT", _
                                            "@InfoExport", _
                                            "@IDAgente", _
                                            "@NotaAllergie", "@NotaDocVend", "@Nota",
                                                       "@TimeStampCol", "@IDClienteFatt"
                                              }

        ' Booleans are sent as 1 or 0, and enums as their numeric text through ToString("D"); for
        ' example, a member whose value is 2 is sent as "2". The final Nothing and -1 are the
        ' starting values for the output parameters @TimeStampCol and @IDClienteFatt.
        SPParams.ParamValues = New Object() {Item.Codice, Item.Descrizione, _
                                             Item.RagioneSociale, Item.Cognome, _
                                             Item.Indirizzo, Item.Citta, Item.Provincia, _
                                             Item.CAP, Item.IDNazione, Item.PartitaIVA, Item.CodiceFiscale, _
                                             Item.Telefono, Item.Telefono2, Item.Telefono3, Item.IndirizzoEMail, _
                                             Item.IDAssortimentoArt, Item.IDSchemaPagClienteFatt, Item.IDClusterPrezzi, _
                                             Item.CodPrezzo, Item.ScontoPerc, _
                                             If(Item.SoloOrdini, 1, 0), If(Item.ExportListinoArt, 1, 0), _
                                             Item.FatturaPA_CodTipo.ToString("D"), Item.FatturaPA_IDNazione, _
                                             Item.FatturaPA_Codice, _
                                             Item.FatturaPA_EsigibilitaIVA.ToString("D"), _
                                             Item.FatturaPA_IndirizzoPEC, If(Item.PortaleB2B_FLEnable, 1, 0), _
                                             Stringhe.Encode(Item.PortaleB2B_Password, "YOUR-STRING-CRYPT-KEY"), _
                                             Item.PortaleB2B_CodLingua.ToString("D"), _
                                             Item.IDPrioritaOrdini, _
                                             Item.DocVendExport_CodTipo.ToString("D"), _
                                             Item.DocVendExport_Path, _
                                             Item.DocVendExport_IDArtTipoCodAlt, _
                                             If(Item.PrezziNettoIVA, 1, 0), _
                                             If(Item.DocVendCreaNoteRif, 1, 0), _
                                             Item.CodTipoStampaDDT.ToString("D"), Item.InfoExport, Item.IDAgente, Item.NotaAllergie, _
                                             Item.NotaDocVend, Item.Nota, _
                                             Nothing, -1
            }

        _MSSqlServer.ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        ' The ID assigned by the database and the new timestamp are copied into the caller's item,
        ' which is what allows a later UpdItem or DelItem on the same item.
        Item.ID = SPParams.IDFieldValue
        Item.TimeStamp = SPParams.TimeStampFieldValue

        ' The array is cloned so that masking the password changes only the logged copy and not
        ' SPParams.ParamValues. The index is found by name, so it stays correct if the parameter
        ' order changes.
        Dim LogValues As Object() = CType(SPParams.ParamValues.Clone, Object())
        LogValues(Array.IndexOf(SPParams.ParamNames, "@Portale_Password")) = "***"

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.BROKER, "ClientiFatt AddItem", _
                       SPParams.ParamNames, LogValues, Nothing)

    End Sub

    ''' <summary>
    ''' Saves every editable field of an existing customer. Item.ID identifies the row, and only the
    ''' timestamp comes back as output.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As ClienteFatt)

        Dim SPParams As MSSqlServer.SqlDBStoredProc

        ' Passing Nothing as the ID output name means only TimeStampFieldValue is read back after
        ' the call.
        SPParams = New MSSqlServer.SqlDBStoredProc("uspUpdClienteFatt", "@TimeStampCol", Nothing)

        ' Order must match ParamValues position by position. @OriginalTimeStampCol carries the
        ' timestamp the item was loaded with, and @TimeStampCol receives the new one.
        SPParams.ParamNames = New String() {"@IDClienteFatt", "@Codice", _
                                            "@Descrizione", "@RagioneSociale", _
                                            "@Cognome", _
                                            "@Indirizzo", "@Citta", "@Provincia", _
                                            "@CAP", "@IDNazione", "@PartitaIVA", _
                                            "@CodiceFiscale", "@Telefono", _
                                            "@Telefono2", "@Telefono3", "@IndirizzoEMail", _
                                            "@IDAssortimentoArt", "@IDSchemaPagClienteFatt", _
                                            "@IDClusterPrezzi", _
                                            "@CodPrezzo", "@ScontoPerc", _
                                            "@FLSoloOrdini", "@FLExportListinoArt", _
                                            "@FatturaPA_CodTipo", _
                                            "@FatturaPA_IDNazione", "@FatturaPA_Codice", _
                                            "@FatturaPA_CodEsigibilitaIVA", _
                                            "@FatturaPA_IndirizzoPEC", _
                                            "@Portale_FLEnable", "@Portale_Password", _
                                            "@Portale_CodLingua", _
                                            "IDPrioritaOrdini", _
                                            "@DocVendExport_CodTipo", "@DocVendExport_Path", _
                                            "@DocVendExport_IDArtTipoCodAlt", _
                                            "@FLPrezziNettoIVA", "@FLDocVendCreaNoteRif", "@CodTipoStampaDDT", _
                                            "@InfoExport", _
                                            "@IDAgente", _
                                            "@NotaAllergie", "@NotaDocVend", "@Nota", _
                                            "@OriginalTimeStampCol", "@TimeStampCol"}

        ' The value list repeats AddItem's conversions (1/0 for booleans, ToString("D") for enums,
        ' encoded password). It differs only in putting the ID first and ending with the item's
        ' current timestamp plus Nothing for the output.
        SPParams.ParamValues = New Object() {Item.ID, Item.Codice, Item.Descrizione, _
                                             Item.RagioneSociale, Item.Cognome, Item.Indirizzo, _
                                             Item.Citta, Item.Provincia, Item.CAP, Item.IDNazione, Item.PartitaIVA, Item.CodiceFiscale, _
                                             Item.Telefono, Item.Telefono2, Item.Telefono3, Item.IndirizzoEMail, _
                                             Item.IDAssortimentoArt, Item.IDSchemaPagClienteFatt, _
                                             Item.IDClusterPrezzi, Item.CodPrezzo, Item.ScontoPerc, _
                                             IIf(Item.SoloOrdini, 1, 0), IIf(Item.ExportListinoArt, 1, 0), _
                                             Item.FatturaPA_CodTipo.ToString("D"), Item.FatturaPA_IDNazione, _
                                             Item.FatturaPA_Codice, _
                                             Item.FatturaPA_EsigibilitaIVA.ToString("D"), _
                                             Item.FatturaPA_IndirizzoPEC, If(Item.PortaleB2B_FLEnable, 1, 0), _
                                             Stringhe.Encode(Item.PortaleB2B_Password, "YOUR-STRING-CRYPT-KEY"), _
                                             Item.PortaleB2B_CodLingua.ToString("D"), _
                                             Item.IDPrioritaOrdini, _
                                             Item.DocVendExport_CodTipo.ToString("D"), _
                                             Item.DocVendExport_Path, _
                                             Item.DocVendExport_IDArtTipoCodAlt, _
                                             If(Item.PrezziNettoIVA, 1, 0), _
                                             If(Item.DocVendCreaNoteRif, 1, 0), _
                                             Item.CodTipoStampaDDT.ToString("D"), Item.InfoExport, Item.IDAgente, Item.NotaAllergie, _
                                             Item.NotaDocVend, Item.Nota, _
                                             Item.TimeStamp, Nothing
                                             }

        _MSSqlServer.ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        ' The refreshed timestamp replaces the old one on the item, so a further UpdItem or
        ' DelItem sends the current value.
        Item.TimeStamp = SPParams.TimeStampFieldValue

        ' The logged copy is masked the same way as in AddItem, so the encoded password never
        ' reaches the log.
        Dim LogValues As Object() = CType(SPParams.ParamValues.Clone, Object())
        LogValues(Array.IndexOf(SPParams.ParamNames, "@Portale_Password")) = "***"

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.BROKER, "ClientiFatt UpdItem", _
                       SPParams.ParamNames, LogValues, Nothing)

    End Sub

    ''' <summary>
    ''' Deletes by ID and sends the item's timestamp. The procedure has no output parameters, and
    ''' the values are logged unmasked because no password is among them.
    ''' </summary>
    Public Sub DelItem(ByRef Item As ClienteFatt)

        Dim SPParams As MSSqlServer.SqlDBStoredProc

        SPParams = New MSSqlServer.SqlDBStoredProc("uspDelClienteFatt", Nothing, Nothing)

        SPParams.ParamNames = New String() {"@IDClienteFatt", _
                                            "@TimeStampCol"}
        SPParams.ParamValues = New Object() {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(SPParams, _DBConn, MSSqlServer.ReturnValueType.None, 360)

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.BROKER, "ClientiFatt DelItem", _
                       SPParams.ParamNames, SPParams.ParamValues, Nothing)

    End Sub

    ''' <summary>
    ''' Returns the first rule that fails, in the order written, or OK if none fails. The checks are
    ''' the code, the company name, and then, only for customers that are not SoloOrdini and only
    ''' when e-invoicing is active, the address and e-invoice data. The item is read but never
    ''' changed.
    ''' </summary>
    Public Function CheckItem(ByRef Item As ClienteFatt, ByVal CodRequired As Boolean, ByVal GestioneFatturaElettronicaAttiva As Boolean) As ClientiFatt_CheckItemResult

        ' An empty code is accepted when CodRequired is False. When a code is present it must be
        ' unique, and the base check receives the item's own ID so that an existing row does not
        ' clash with itself.
        If CodRequired AndAlso String.IsNullOrEmpty(Item.Codice) Then Return ClientiFatt_CheckItemResult.CODICE_MANCANTE
        If Not String.IsNullOrEmpty(Item.Codice) AndAlso Not Me.CheckUniqueItemCod(Item.Codice,
                                                                                  Item.ID) Then Return ClientiFatt_CheckItemResult.CODICE_NON_UNIVOCO

        If String.IsNullOrEmpty(Item.RagioneSociale) Then Return ClientiFatt_CheckItemResult.DESCR_1_MANCANTE
        ' Customers marked SoloOrdini skip every billing and e-invoice check below.
        If Not Item.SoloOrdini Then

            If GestioneFatturaElettronicaAttiva Then

                ' NON deve essere la "definizione minima" ma deve contenere il più possibile
                If String.IsNullOrEmpty(Item.Indirizzo.Trim) Then Return ClientiFatt_CheckItemResult.DATI_FATTURAZIONE_MANCANTI
                If String.IsNullOrEmpty(Item.CAP.Trim) Then Return ClientiFatt_CheckItemResult.DATI_FATTURAZIONE_MANCANTI
                If String.IsNullOrEmpty(Item.Citta.Trim) Then Return ClientiFatt_CheckItemResult.DATI_FATTURAZIONE_MANCANTI
                ' -1 is the "no country chosen" value set by SetDefault.
                If Item.IDNazione = -1 Then Return ClientiFatt_CheckItemResult.DATI_FATTURAZIONE_MANCANTI
                ' Province is required only when the view-supplied SiglaNazione is exactly "IT".
                If Item.SiglaNazione.Equals("IT") AndAlso String.IsNullOrEmpty(Item.Provincia.Trim) Then Return ClientiFatt_CheckItemResult.DATI_FATTURAZIONE_MANCANTI

                ' The e-invoice country, type and code are checked one after another, so the first
                ' missing value decides which result is returned.
                If Item.FatturaPA_IDNazione = -1 Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_MANCANTI
                If Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.NON_DEFINITO Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_TIPO_MANCANTE
                If String.IsNullOrEmpty(Item.FatturaPA_Codice.Trim) Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_CODICE_MANCANTE
                ' Code length depends on the type. CODICE_UNIVOCO and CODICE_IPA need 7 characters
                ' after Trim, and CODICE_DESTINATARIO_SDI needs 6. So "0000000" passes as
                ' CODICE_UNIVOCO but fails as CODICE_DESTINATARIO_SDI.
                If Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_UNIVOCO OrElse Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_IPA Then
                    If Item.FatturaPA_Codice.Trim.Length <> 7 Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_CODICE_NON_CORRETTO
                End If
                If Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_DESTINATARIO_SDI Then
                    If Item.FatturaPA_Codice.Trim.Length <> 6 Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_CODICE_NON_CORRETTO
                End If
                ' A private recipient needs a surname in addition to the company name checked
                ' above.
                If Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.PRIVATO AndAlso String.IsNullOrEmpty(Item.Cognome) Then Return ClientiFatt_CheckItemResult.COGNOME_MANCANTE

                ' For Italian customers the VAT number is required and format-checked only for
                ' type CODICE_UNIVOCO. For other types an empty VAT number is accepted here.
                If Item.SiglaNazione.Equals("IT") Then

                    If Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_UNIVOCO AndAlso String.IsNullOrEmpty(Item.PartitaIVA) Then Return ClientiFatt_CheckItemResult.PARTITA_IVA_MANCANTE
                    If Item.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_UNIVOCO AndAlso Not Stringhe.IsVatNumberOK(Item.PartitaIVA) Then Return ClientiFatt_CheckItemResult.PARTITA_IVA_NON_CORRETTA
                    ' VAT uniqueness is checked only for unsaved items (ID -1), so the query
                    ' excludes no row and any existing match fails the check.
                    If Item.ID = -1 AndAlso Not String.IsNullOrEmpty(Item.PartitaIVA) AndAlso Not Me.ControllaPartitaIVAUnivoca(Item.PartitaIVA, Item.ID) Then Return ClientiFatt_CheckItemResult.PARTITA_IVA_NON_UNIVOCA

                    ' The fiscal code is optional. When present it must pass the format check, and
                    ' for unsaved items it must also not already exist.
                    If Not String.IsNullOrEmpty(Item.CodiceFiscale) Then
                        If Not Stringhe.IsFiscalCodeOK(Item.CodiceFiscale) Then Return ClientiFatt_CheckItemResult.CODICE_FISCALE_NON_CORRETTO
                        If Item.ID = -1 AndAlso Not Me.ControllaCodiceFiscaleUnivoco(Item.CodiceFiscale, Item.ID) Then Return ClientiFatt_CheckItemResult.CODICE_FISCALE_NON_UNIVOCO
                    End If

                Else
                    ' CLIENTE ESTERO
                    If Item.FatturaPA_Codice <> "XXXXXXX" Then  ' XXXXXXX standard XML
                        ' A foreign customer's code must be exactly "XXXXXXX", compared without
                        ' Trim and with case kept. So the SetDefault value "0000000" fails for
                        ' foreign customers.
                        Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_CODICE_ESTERO_NON_CORRETTO
                    End If
                End If

                ' The VAT chargeability must be chosen. Because SetDefault leaves it as
                ' NON_DEFINITO, a default item never passes when e-invoicing is active.
                If Item.FatturaPA_EsigibilitaIVA = ClienteFatt_FatturaPA_EsigibilitaIVA.NON_DEFINITO Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_ESIGIBILITA_IVA_MANCANTE
                ' The PEC address is optional, but a non-empty one must pass the e-mail format
                ' check.
                If Not String.IsNullOrEmpty(Item.FatturaPA_IndirizzoPEC) AndAlso Not Stringhe.EMailAddressISOK(Item.FatturaPA_IndirizzoPEC, False) Then Return ClientiFatt_CheckItemResult.DATI_FATTURA_ELETTR_PEC_NON_CORRETTA

            End If

        End If

        Return ClientiFatt_CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Marks a customer as exported by writing FLEsportato = 1 straight to the table. This skips
    ''' the stored procedures and writes no log entry, and an ID with no row updates nothing.
    ''' </summary>
    Public Sub SetExportFlag(ByVal IDClienteFatt As Integer)

        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = 1 WHERE {2} = {3}", _
                                                   "ClienteFatturazione", "FLEsportato", _
                                                   "IDClienteFatt", IDClienteFatt), _
                                     _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Changes only the assortment reference with a direct UPDATE. Like SetExportFlag, it does not
    ''' go through uspUpdClienteFatt and is not logged.
    ''' </summary>
    Public Sub SetIDAssortimentoArt(ByVal IDClienteFatt As Integer, ByVal IDAssortimentoArt As Integer)

        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                                                   "ClienteFatturazione", "IDAssortimentoArt", IDAssortimentoArt, _
                                                   "IDClienteFatt", IDClienteFatt), _
                                     _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Changes only the agent reference with a direct UPDATE, with the same limits as
    ''' SetIDAssortimentoArt.
    ''' </summary>
    Public Sub SetIDAgente(ByVal IDClienteFatt As Integer, ByVal IDAgente As Integer)

        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {2} WHERE {3} = {4}", _
                                                   "ClienteFatturazione", "IDAgente", IDAgente, _
                                                   "IDClienteFatt", IDClienteFatt), _
                                     _DBConn, 30)

    End Sub

    ''' <summary>
    ''' Reads only the DDT print type from the view, without loading the whole record.
    ''' </summary>
    Public Function GetCodTipoStampaDDT(ByVal IDClienteFatt As Integer) As ClienteFatt_TipoStampaDDT

        Dim Result As Object

        Result = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _
                                                          "CodTipoStampaDDT", "viewClienteFatturazione", "IDClienteFatt", IDClienteFatt), _
                                            _DBConn)

        ' A missing row or a NULL value both give NON_DEFINITO instead of an exception. Any other
        ' value is converted with CShort and then cast to the enum.
        If Result Is Nothing OrElse IsDBNull(Result) Then
            Return ClienteFatt_TipoStampaDDT.NON_DEFINITO
        Else
            Return CType(CShort(Result), ClienteFatt_TipoStampaDDT)
        End If

    End Function

    ''' <summary>
    ''' These are the same table, view, ID-column and code-column names that the hand-written
    ''' queries in this class use; if one changes, the other must change with it.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, "ClienteFatturazione", "viewClienteFatturazione", "IDClienteFatt", "Codice", Nothing)
    End Sub

    ''' <summary>
    ''' One customer record as a value type. Because assigning or passing it ByVal copies it, the
    ''' methods that must write back into it take it ByRef.
    ''' </summary>
    Public Structure ClienteFatt

        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public RagioneSociale As String
        Public Cognome As String
        Public Indirizzo As String
        Public Citta As String
        Public Provincia As String
        Public CAP As String
        Public IDNazione As Integer
        Public PartitaIVA As String
        Public CodiceFiscale As String
        Public Telefono As String
        Public Telefono2 As String
        Public Telefono3 As String
        Public IndirizzoEMail As String
        Public IDAssortimentoArt As Integer
        Public IDSchemaPagClienteFatt As Integer
        Public IDClusterPrezzi As Integer
        Public CodPrezzo As Short
        ''' <summary>
        ''' Held as text, not as a number, and read with ToString in GetItem.
        ''' </summary>
        Public ScontoPerc As String
        Public SoloOrdini As Boolean
        Public ExportListinoArt As Boolean

        Public FatturaPA_CodTipo As ClienteFatt_FatturaPA_Tipo
        Public FatturaPA_IDNazione As Integer
        Public FatturaPA_Codice As String
        Public FatturaPA_EsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA
        Public FatturaPA_IndirizzoPEC As String

        Public PortaleB2B_FLEnable As Boolean
        Public PortaleB2B_Password As String
        Public PortaleB2B_CodLingua As Lingua

        Public IDPrioritaOrdini As Integer

        Public DocVendExport_CodTipo As ClienteFatt_TipoFileExportDocVend
        Public DocVendExport_Path As String
        Public DocVendExport_IDArtTipoCodAlt As Integer

        Public PrezziNettoIVA As Boolean

        Public DocVendCreaNoteRif As Boolean

        Public CodTipoStampaDDT As ClienteFatt_TipoStampaDDT

        Public InfoExport As String

        Public IDAgente As Integer

        Public NotaAllergie As String

        Public NotaDocVend As String

        Public Nota As String

        ''' <summary>
        ''' Holds whatever TimeStampCol returns, unchanged. It is Nothing until the item is loaded
        ''' or saved, and it is passed back to the database as-is.
        ''' </summary>
        Public TimeStamp As Object

        ' CAMPI DELLA VISTA
        Public Nominativo As String
        ''' <summary>
        ''' SiglaNazione and the fields after it come only from the view and are never sent to the
        ''' stored procedures.
        ''' </summary>
        Public SiglaNazione As String

        Public FatturaPA_SiglaNazione As String

        Public CodClusterPrezzi As String

        ''' <summary>
        ''' Must be called on a new ClienteFatt before use. A freshly declared structure has Nothing
        ''' strings, and CheckItem calls Trim on several of them, which would fail. IDs are set to
        ''' -1, meaning unset or new.
        ''' </summary>
        Public Sub SetDefault()

            Me.ID = -1

            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.RagioneSociale = String.Empty
            Me.Cognome = String.Empty
            Me.Indirizzo = String.Empty
            Me.Citta = String.Empty
            Me.Provincia = String.Empty
            Me.CAP = String.Empty
            Me.IDNazione = -1
            Me.PartitaIVA = String.Empty
            Me.CodiceFiscale = String.Empty
            Me.Telefono = String.Empty
            Me.Telefono2 = String.Empty
            Me.Telefono3 = String.Empty
            Me.IndirizzoEMail = String.Empty
            Me.Nota = String.Empty

            Me.IDAssortimentoArt = -1
            Me.IDSchemaPagClienteFatt = -1
            Me.IDClusterPrezzi = -1
            Me.CodPrezzo = 1
            Me.ScontoPerc = String.Empty
            Me.SoloOrdini = False
            Me.ExportListinoArt = False

            ' The e-invoice defaults are CODICE_UNIVOCO with code "0000000". That code passes the
            ' 7-character length check but fails the foreign-customer rule in CheckItem.
            Me.FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.CODICE_UNIVOCO
            Me.FatturaPA_IDNazione = -1
            Me.FatturaPA_Codice = "0000000"
            Me.FatturaPA_EsigibilitaIVA = ClienteFatt_FatturaPA_EsigibilitaIVA.NON_DEFINITO
            Me.FatturaPA_IndirizzoPEC = String.Empty

            Me.PortaleB2B_FLEnable = False
            Me.PortaleB2B_Password = String.Empty
            Me.PortaleB2B_CodLingua = Lingua.ITALIANO

            Me.IDPrioritaOrdini = -1

            Me.DocVendExport_CodTipo = ClienteFatt_TipoFileExportDocVend.STANDARD
            Me.DocVendExport_Path = String.Empty
            Me.DocVendExport_IDArtTipoCodAlt = -1

            Me.PrezziNettoIVA = False

            ' This flag defaults to True, while the other boolean flags default to False.
            Me.DocVendCreaNoteRif = True

            ' A new customer starts with DESCR_ART_CLI as DDT print type, and GetCodTipoStampaDDT
            ' returns NON_DEFINITO only when no row or value is found.
            Me.CodTipoStampaDDT = ClienteFatt_TipoStampaDDT.DESCR_ART_CLI

            Me.InfoExport = String.Empty

            Me.IDAgente = -1

            Me.NotaAllergie = String.Empty
            Me.NotaDocVend = String.Empty

            Me.TimeStamp = Nothing

            Me.Nominativo = String.Empty
            Me.SiglaNazione = String.Empty

            Me.FatturaPA_SiglaNazione = String.Empty

            Me.CodClusterPrezzi = String.Empty

        End Sub

    End Structure

End Class
