' Stand-in for the maker's assembly Sydadex.Base (not served by any registry): the enums of
' Sydadex.Base.Enumerati that Sydadex.Anag names, with the members that it uses; 0 is "not set".
Namespace Sydadex.Base

    Public NotInheritable Class Enumerati

        Public Enum Lingua As Short
            NonDefinita
            ITALIANO
            INGLESE
            TEDESCO
            FRANCESE
            SPAGNOLO
        End Enum

        Public Enum Articolo_CodStato As Short
            Attivo
            CessataProduzione
            InAttesa
        End Enum

        Public Enum AliquoteIVA_FatturaPA_Natura As Short
            NonDefinita
            N1
            N2
            N3
            N4
            N5
            N6
            N7
        End Enum

        Public Enum ClienteFatt_FatturaPA_Tipo As Short
            NON_DEFINITO
            CODICE_UNIVOCO
            CODICE_IPA
            CODICE_DESTINATARIO_SDI
            PRIVATO
        End Enum

        Public Enum ClienteFatt_FatturaPA_EsigibilitaIVA As Short
            NON_DEFINITO
            IMMEDIATA
            DIFFERITA
            SCISSIONE_PAGAMENTI
        End Enum

        Public Enum ClienteFatt_TipoFileExportDocVend As Short
            STANDARD
        End Enum

        Public Enum ClienteFatt_TipoStampaDDT As Short
            NON_DEFINITO
            DESCR_ART_CLI
        End Enum

        Public Enum ClientiFatt_CheckItemResult
            OK
            CODICE_MANCANTE
            CODICE_NON_UNIVOCO
            DESCR_1_MANCANTE
            DATI_FATTURAZIONE_MANCANTI
            PARTITA_IVA_MANCANTE
            PARTITA_IVA_NON_CORRETTA
            PARTITA_IVA_NON_UNIVOCA
            CODICE_FISCALE_NON_CORRETTO
            CODICE_FISCALE_NON_UNIVOCO
            COGNOME_MANCANTE
            DATI_FATTURA_ELETTR_MANCANTI
            DATI_FATTURA_ELETTR_TIPO_MANCANTE
            DATI_FATTURA_ELETTR_CODICE_MANCANTE
            DATI_FATTURA_ELETTR_CODICE_NON_CORRETTO
            DATI_FATTURA_ELETTR_CODICE_ESTERO_NON_CORRETTO
            DATI_FATTURA_ELETTR_PEC_NON_CORRETTA
            DATI_FATTURA_ELETTR_ESIGIBILITA_IVA_MANCANTE
        End Enum

        Public Enum ComponentiDiBa_Tipo As Short
            NonDefinito
            ProdottoPF
        End Enum

        Public Enum ComponentiDiBa_TipoUtilizzo As Short
            NonDefinito
            ComponenteSpec
        End Enum

        Public Enum EDrawer_Tipo As Short
            NonDefinito
            PC
        End Enum

        Public Enum Fornitore_CheckItemResult
            NoErr
            ErrCodeCanNotBeEmpty
            ErrCodeAlreadyExists
            ErrDescrCanNotBeEmpty
            ErrPartitaIVACanNotBeEmpty
            ErrPartitaIVANotValid
            ErrPartitaIVANotUnique
            ErrCodiceFiscaleCanNotBeEmpty
            ErrCodiceFiscaleNotValid
            ErrCodiceFiscaleNotUnique
        End Enum

        Public Enum Fornitore_TipoFileAnagArt As Short
            NonDefinito
        End Enum

        Public Enum Fornitore_TipoFileDoc As Short
            NonDefinito
        End Enum

        Public Enum Fornitore_TipoFileOrdini As Short
            NonDefinito
        End Enum

        Public Enum PuntoVendita_CheckItemResult
            Ok
            CodiceMancante
            CodicePresente
            DescrizioneMancante
            EMailKO
            FatturaPA_CodiceMancante
            FatturaPA_CodiceErrato
            FatturaPA_IndirizzoRichiesto
            FatturaPA_NazioneRichiesta
            FatturaPA_RegimeFiscaleErrato
        End Enum

        Public Enum PuntoVendita_CodModelloCasse As Short
            Nessuno
            GeneratoreSW3
        End Enum

        Public Enum PuntoVendita_CodModelloBilance As Short
            Nessuna
        End Enum

        Public Enum PuntoVendita_CodModelloEtichette As Short
            Nessuno
        End Enum

        Public Enum PuntoVendita_FatturaPA_RegimeFiscale As Short
            NonDefinito
            RF01
            RF02
        End Enum

        Public Enum PuntoVendita_VerTPVariazioni As Short
            NonDefinita
        End Enum

    End Class

End Namespace
