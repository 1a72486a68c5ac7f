-- Group C1 schema: countries (Nazione), stores (PuntoVendita), suppliers (Fornitore), their links to
-- stores (Fornitore_PuntoVendita), their depots (Fornitore_Depositi) and article groups (GruppoArticoli).
-- Batches are separated by GO; the style is that of Anag.sql (a stale row version raises an error).

-- Nazioni (countries) --------------------------------------------------------------------------------

CREATE TABLE Nazione (
  IDNazione int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Sigla nvarchar(5) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ('')
)
GO

-- PuntiVendita (stores) ------------------------------------------------------------------------------
-- DataAttivazione, DataDisattivazione, UltimaDataImportDocVend, FatturaPA_ProgressivoInvio and
-- FLCorrispettiviVentilazioneIVA are not passed by uspIns/uspUpdPuntoVendita: the insert gives them
-- their starting values (a DataDisattivazione of 1900-01-01 means "not deactivated").

CREATE TABLE PuntoVendita (
  IDPV int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDClusterPrezzi int NOT NULL DEFAULT (-1),
  Codice nvarchar(20) NOT NULL,
  CodChiusuraSettimanale tinyint NOT NULL DEFAULT (0),
  RagioneSociale nvarchar(100) NOT NULL DEFAULT (''),
  CittaRegistroImprese nvarchar(50) NOT NULL DEFAULT (''),
  NumRegistrazioneCCIAA nvarchar(50) NOT NULL DEFAULT (''),
  CapitaleSociale decimal(18,2) NOT NULL DEFAULT (0),
  IndirizzoSede nvarchar(100) NOT NULL DEFAULT (''),
  CAPSede nvarchar(10) NOT NULL DEFAULT (''),
  CittaSede nvarchar(50) NOT NULL DEFAULT (''),
  ProvinciaSede nvarchar(5) NOT NULL DEFAULT (''),
  IDNazioneSede int NOT NULL DEFAULT (-1),
  PartitaIVA nvarchar(20) NOT NULL DEFAULT (''),
  CodiceFiscale nvarchar(20) NOT NULL DEFAULT (''),
  CAPAttivita nvarchar(10) NOT NULL DEFAULT (''),
  IndirizzoAttivita nvarchar(100) NOT NULL DEFAULT (''),
  ProvinciaAttivita nvarchar(5) NOT NULL DEFAULT (''),
  CittaAttivita nvarchar(50) NOT NULL DEFAULT (''),
  IDNazioneAttivita int NOT NULL DEFAULT (-1),
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  TPVariazioniCodVersione smallint NOT NULL DEFAULT (0),
  CodModelloCasse smallint NOT NULL DEFAULT (0),
  CodModelloBilance smallint NOT NULL DEFAULT (0),
  CodModelloEtichette smallint NOT NULL DEFAULT (0),
  IndirizzoEMail nvarchar(100) NOT NULL DEFAULT (''),
  FLMagEsterno bit NOT NULL DEFAULT (0),
  FLDeposito bit NOT NULL DEFAULT (0),
  ECommDataInvioVariazioni datetime NULL,
  ECommDataRicezioneOrdini datetime NULL,
  FatturaPA_FLAbilitaExport bit NOT NULL DEFAULT (0),
  FatturaPA_IDNazione int NOT NULL DEFAULT (-1),
  FatturaPA_Codice nvarchar(10) NOT NULL DEFAULT (''),
  FatturaPA_CodRegimeFiscale smallint NOT NULL DEFAULT (0),
  DocVendSuffissoDDT nvarchar(10) NOT NULL DEFAULT (''),
  DocVendSuffissoFattAcc nvarchar(10) NOT NULL DEFAULT (''),
  DocVendSuffissoFattDiff nvarchar(10) NOT NULL DEFAULT (''),
  DocVendSuffissoNotaCredito nvarchar(10) NOT NULL DEFAULT (''),
  DocVendSuffissoResoMerci nvarchar(10) NOT NULL DEFAULT (''),
  DocVendSuffissoPreventivo nvarchar(10) NOT NULL DEFAULT (''),
  DataAttivazione datetime NULL,
  DataDisattivazione datetime NULL,
  FatturaPA_ProgressivoInvio int NOT NULL DEFAULT (0),
  FLCorrispettiviVentilazioneIVA bit NOT NULL DEFAULT (0),
  UltimaDataImportDocVend datetime NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewPuntoVendita AS
SELECT P.IDPV, P.IDClusterPrezzi, P.Codice, P.CodChiusuraSettimanale, P.RagioneSociale,
       P.CittaRegistroImprese, P.NumRegistrazioneCCIAA, P.CapitaleSociale, P.IndirizzoSede, P.CAPSede,
       P.CittaSede, P.ProvinciaSede, P.IDNazioneSede, P.PartitaIVA, P.CodiceFiscale, P.CAPAttivita,
       P.IndirizzoAttivita, P.ProvinciaAttivita, P.CittaAttivita, P.IDNazioneAttivita, P.Descrizione,
       P.TPVariazioniCodVersione, P.CodModelloCasse, P.CodModelloBilance, P.CodModelloEtichette,
       P.IndirizzoEMail, P.FLMagEsterno, P.FLDeposito, P.ECommDataInvioVariazioni, P.ECommDataRicezioneOrdini,
       P.FatturaPA_FLAbilitaExport, P.FatturaPA_IDNazione, P.FatturaPA_Codice, P.FatturaPA_CodRegimeFiscale,
       P.DocVendSuffissoDDT, P.DocVendSuffissoFattAcc, P.DocVendSuffissoFattDiff,
       P.DocVendSuffissoNotaCredito, P.DocVendSuffissoResoMerci, P.DocVendSuffissoPreventivo,
       P.DataAttivazione, P.DataDisattivazione, P.FatturaPA_ProgressivoInvio,
       P.FLCorrispettiviVentilazioneIVA, P.UltimaDataImportDocVend, P.TimeStampCol,
       ISNULL(NS.Sigla, '') AS SiglaNazioneSede, ISNULL(NF.Sigla, '') AS FatturaPA_SiglaNazione
  FROM PuntoVendita P
  LEFT JOIN Nazione NS ON NS.IDNazione = P.IDNazioneSede
  LEFT JOIN Nazione NF ON NF.IDNazione = P.FatturaPA_IDNazione
GO

CREATE PROCEDURE uspInsPuntoVendita
  @IDClusterPrezzi int, @Codice nvarchar(20), @CodChiusuraSettimanale tinyint, @RagioneSociale nvarchar(100),
  @CittaRegistroImprese nvarchar(50), @NumRegistrazioneCCIAA nvarchar(50), @CapitaleSociale decimal(18,2),
  @IndirizzoSede nvarchar(100), @CAPSede nvarchar(10), @CittaSede nvarchar(50), @ProvinciaSede nvarchar(5),
  @IDNazioneSede int, @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20), @CAPAttivita nvarchar(10),
  @IndirizzoAttivita nvarchar(100), @ProvinciaAttivita nvarchar(5), @CittaAttivita nvarchar(50),
  @IDNazioneAttivita int, @Descrizione nvarchar(100), @TPVariazioniCodVersione smallint,
  @CodModelloCasse smallint, @CodModelloBilance smallint, @CodModelloEtichette smallint,
  @IndirizzoEMail nvarchar(100), @FLMagEsterno bit, @FLDeposito bit, @ECommDataInvioVariazioni datetime,
  @ECommDataRicezioneOrdini datetime, @FatturaPA_FLAbilitaExport bit, @FatturaPA_IDNazione int,
  @FatturaPA_Codice nvarchar(10), @FatturaPA_CodRegimeFiscale smallint, @DocVendSuffissoDDT nvarchar(10),
  @DocVendSuffissoFattAcc nvarchar(10), @DocVendSuffissoFattDiff nvarchar(10),
  @DocVendSuffissoNotaCredito nvarchar(10), @DocVendSuffissoResoMerci nvarchar(10),
  @DocVendSuffissoPreventivo nvarchar(10),
  @TimeStampCol binary(8) OUTPUT, @IDPV int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO PuntoVendita (
    IDClusterPrezzi, Codice, CodChiusuraSettimanale, RagioneSociale, CittaRegistroImprese,
    NumRegistrazioneCCIAA, CapitaleSociale, IndirizzoSede, CAPSede, CittaSede, ProvinciaSede, IDNazioneSede,
    PartitaIVA, CodiceFiscale, CAPAttivita, IndirizzoAttivita, ProvinciaAttivita, CittaAttivita,
    IDNazioneAttivita, Descrizione, TPVariazioniCodVersione, CodModelloCasse, CodModelloBilance,
    CodModelloEtichette, IndirizzoEMail, FLMagEsterno, FLDeposito, ECommDataInvioVariazioni,
    ECommDataRicezioneOrdini, FatturaPA_FLAbilitaExport, FatturaPA_IDNazione, FatturaPA_Codice,
    FatturaPA_CodRegimeFiscale, DocVendSuffissoDDT, DocVendSuffissoFattAcc, DocVendSuffissoFattDiff,
    DocVendSuffissoNotaCredito, DocVendSuffissoResoMerci, DocVendSuffissoPreventivo, DataAttivazione,
    DataDisattivazione, UltimaDataImportDocVend)
  VALUES (
    @IDClusterPrezzi, @Codice, @CodChiusuraSettimanale, @RagioneSociale, @CittaRegistroImprese,
    @NumRegistrazioneCCIAA, @CapitaleSociale, @IndirizzoSede, @CAPSede, @CittaSede, @ProvinciaSede,
    @IDNazioneSede, @PartitaIVA, @CodiceFiscale, @CAPAttivita, @IndirizzoAttivita, @ProvinciaAttivita,
    @CittaAttivita, @IDNazioneAttivita, @Descrizione, @TPVariazioniCodVersione, @CodModelloCasse,
    @CodModelloBilance, @CodModelloEtichette, @IndirizzoEMail, @FLMagEsterno, @FLDeposito,
    @ECommDataInvioVariazioni, @ECommDataRicezioneOrdini, @FatturaPA_FLAbilitaExport, @FatturaPA_IDNazione,
    @FatturaPA_Codice, @FatturaPA_CodRegimeFiscale, @DocVendSuffissoDDT, @DocVendSuffissoFattAcc,
    @DocVendSuffissoFattDiff, @DocVendSuffissoNotaCredito, @DocVendSuffissoResoMerci,
    @DocVendSuffissoPreventivo, '19000101', '19000101', '19000101');
  SET @IDPV = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM PuntoVendita WHERE IDPV = @IDPV;
END
GO

CREATE PROCEDURE uspUpdPuntoVendita
  @IDPV int,
  @IDClusterPrezzi int, @Codice nvarchar(20), @CodChiusuraSettimanale tinyint, @RagioneSociale nvarchar(100),
  @CittaRegistroImprese nvarchar(50), @NumRegistrazioneCCIAA nvarchar(50), @CapitaleSociale decimal(18,2),
  @IndirizzoSede nvarchar(100), @CAPSede nvarchar(10), @CittaSede nvarchar(50), @ProvinciaSede nvarchar(5),
  @IDNazioneSede int, @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20), @CAPAttivita nvarchar(10),
  @IndirizzoAttivita nvarchar(100), @ProvinciaAttivita nvarchar(5), @CittaAttivita nvarchar(50),
  @IDNazioneAttivita int, @Descrizione nvarchar(100), @TPVariazioniCodVersione smallint,
  @CodModelloCasse smallint, @CodModelloBilance smallint, @CodModelloEtichette smallint,
  @IndirizzoEMail nvarchar(100), @FLMagEsterno bit, @FLDeposito bit, @ECommDataInvioVariazioni datetime,
  @ECommDataRicezioneOrdini datetime, @FatturaPA_FLAbilitaExport bit, @FatturaPA_IDNazione int,
  @FatturaPA_Codice nvarchar(10), @FatturaPA_CodRegimeFiscale smallint, @DocVendSuffissoDDT nvarchar(10),
  @DocVendSuffissoFattAcc nvarchar(10), @DocVendSuffissoFattDiff nvarchar(10),
  @DocVendSuffissoNotaCredito nvarchar(10), @DocVendSuffissoResoMerci nvarchar(10),
  @DocVendSuffissoPreventivo nvarchar(10),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE PuntoVendita SET
      IDClusterPrezzi = @IDClusterPrezzi, Codice = @Codice, CodChiusuraSettimanale = @CodChiusuraSettimanale,
      RagioneSociale = @RagioneSociale, CittaRegistroImprese = @CittaRegistroImprese,
      NumRegistrazioneCCIAA = @NumRegistrazioneCCIAA, CapitaleSociale = @CapitaleSociale,
      IndirizzoSede = @IndirizzoSede, CAPSede = @CAPSede, CittaSede = @CittaSede,
      ProvinciaSede = @ProvinciaSede, IDNazioneSede = @IDNazioneSede, PartitaIVA = @PartitaIVA,
      CodiceFiscale = @CodiceFiscale, CAPAttivita = @CAPAttivita, IndirizzoAttivita = @IndirizzoAttivita,
      ProvinciaAttivita = @ProvinciaAttivita, CittaAttivita = @CittaAttivita,
      IDNazioneAttivita = @IDNazioneAttivita, Descrizione = @Descrizione,
      TPVariazioniCodVersione = @TPVariazioniCodVersione, CodModelloCasse = @CodModelloCasse,
      CodModelloBilance = @CodModelloBilance, CodModelloEtichette = @CodModelloEtichette,
      IndirizzoEMail = @IndirizzoEMail, FLMagEsterno = @FLMagEsterno, FLDeposito = @FLDeposito,
      ECommDataInvioVariazioni = @ECommDataInvioVariazioni,
      ECommDataRicezioneOrdini = @ECommDataRicezioneOrdini,
      FatturaPA_FLAbilitaExport = @FatturaPA_FLAbilitaExport, FatturaPA_IDNazione = @FatturaPA_IDNazione,
      FatturaPA_Codice = @FatturaPA_Codice, FatturaPA_CodRegimeFiscale = @FatturaPA_CodRegimeFiscale,
      DocVendSuffissoDDT = @DocVendSuffissoDDT, DocVendSuffissoFattAcc = @DocVendSuffissoFattAcc,
      DocVendSuffissoFattDiff = @DocVendSuffissoFattDiff,
      DocVendSuffissoNotaCredito = @DocVendSuffissoNotaCredito,
      DocVendSuffissoResoMerci = @DocVendSuffissoResoMerci,
      DocVendSuffissoPreventivo = @DocVendSuffissoPreventivo
   WHERE IDPV = @IDPV AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('PuntoVendita: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM PuntoVendita WHERE IDPV = @IDPV;
END
GO

CREATE PROCEDURE uspDelPuntoVendita
  @IDPV int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM PuntoVendita WHERE IDPV = @IDPV AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('PuntoVendita: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- Fornitori (suppliers) -----------------------------------------------------------------------------

CREATE TABLE Fornitore (
  IDFornitore int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodPriorita tinyint NOT NULL DEFAULT (0),
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  RagioneSociale nvarchar(100) NOT NULL DEFAULT (''),
  Codice nvarchar(20) NOT NULL DEFAULT (''),
  Indirizzo nvarchar(100) NOT NULL DEFAULT (''),
  Citta nvarchar(50) NOT NULL DEFAULT (''),
  CAP nvarchar(10) NOT NULL DEFAULT (''),
  Provincia nvarchar(5) NOT NULL DEFAULT (''),
  IndirizzoMail nvarchar(100) NOT NULL DEFAULT (''),
  Telefono1 nvarchar(30) NOT NULL DEFAULT (''),
  Telefono2 nvarchar(30) NOT NULL DEFAULT (''),
  PartitaIVA nvarchar(20) NOT NULL DEFAULT (''),
  CodiceFiscale nvarchar(20) NOT NULL DEFAULT (''),
  CodTipoFileAnag smallint NOT NULL DEFAULT (0),
  CodTipoFileDoc smallint NOT NULL DEFAULT (0),
  CodTipoFileOrdini smallint NOT NULL DEFAULT (0),
  PathFileAnag nvarchar(255) NOT NULL DEFAULT (''),
  PathFileDoc nvarchar(255) NOT NULL DEFAULT (''),
  PathFileOrdini nvarchar(255) NOT NULL DEFAULT (''),
  FileAnag nvarchar(255) NOT NULL DEFAULT (''),
  FileDoc nvarchar(255) NOT NULL DEFAULT (''),
  FileOrdini nvarchar(255) NOT NULL DEFAULT (''),
  DataImportAnag datetime NULL,
  IDUnitaMisuraAcq int NOT NULL DEFAULT (-1),
  FLPrezziCartone bit NOT NULL DEFAULT (0),
  FLVarArtInfo varbinary(max) NULL,
  IDSchemaPagForn int NULL,
  Referente1_Nominativo nvarchar(100) NOT NULL DEFAULT (''),
  Referente1_Titolo nvarchar(50) NOT NULL DEFAULT (''),
  Referente1_NumTelUff nvarchar(30) NOT NULL DEFAULT (''),
  Referente1_NumTelCell nvarchar(30) NOT NULL DEFAULT (''),
  Referente1_NumTelFax nvarchar(30) NOT NULL DEFAULT (''),
  Referente1_IndEMail nvarchar(100) NOT NULL DEFAULT (''),
  Referente2_Nominativo nvarchar(100) NOT NULL DEFAULT (''),
  Referente2_Titolo nvarchar(50) NOT NULL DEFAULT (''),
  Referente2_NumTelUff nvarchar(30) NOT NULL DEFAULT (''),
  Referente2_NumTelCell nvarchar(30) NOT NULL DEFAULT (''),
  Referente2_NumTelFax nvarchar(30) NOT NULL DEFAULT (''),
  Referente2_IndEMail nvarchar(100) NOT NULL DEFAULT (''),
  Referente3_Nominativo nvarchar(100) NOT NULL DEFAULT (''),
  Referente3_Titolo nvarchar(50) NOT NULL DEFAULT (''),
  Referente3_NumTelUff nvarchar(30) NOT NULL DEFAULT (''),
  Referente3_NumTelCell nvarchar(30) NOT NULL DEFAULT (''),
  Referente3_NumTelFax nvarchar(30) NOT NULL DEFAULT (''),
  Referente3_IndEMail nvarchar(100) NOT NULL DEFAULT (''),
  Referente4_Nominativo nvarchar(100) NOT NULL DEFAULT (''),
  Referente4_Titolo nvarchar(50) NOT NULL DEFAULT (''),
  Referente4_NumTelUff nvarchar(30) NOT NULL DEFAULT (''),
  Referente4_NumTelCell nvarchar(30) NOT NULL DEFAULT (''),
  Referente4_NumTelFax nvarchar(30) NOT NULL DEFAULT (''),
  Referente4_IndEMail nvarchar(100) NOT NULL DEFAULT (''),
  Referente5_Nominativo nvarchar(100) NOT NULL DEFAULT (''),
  Referente5_Titolo nvarchar(50) NOT NULL DEFAULT (''),
  Referente5_NumTelUff nvarchar(30) NOT NULL DEFAULT (''),
  Referente5_NumTelCell nvarchar(30) NOT NULL DEFAULT (''),
  Referente5_NumTelFax nvarchar(30) NOT NULL DEFAULT (''),
  Referente5_IndEMail nvarchar(100) NOT NULL DEFAULT (''),
  Nota nvarchar(max) NULL,
  CC_Banca nvarchar(100) NOT NULL DEFAULT (''),
  CC_Filiale nvarchar(100) NOT NULL DEFAULT (''),
  CC_FilialeIndirizzo nvarchar(200) NOT NULL DEFAULT (''),
  CC_IBAN nvarchar(34) NOT NULL DEFAULT (''),
  FLCeDi bit NOT NULL DEFAULT (0),
  FLDocAcqNumAuto bit NOT NULL DEFAULT (0),
  FLDocAcqDataMovMerceNow bit NOT NULL DEFAULT (0),
  FLEstero bit NOT NULL DEFAULT (0),
  FLTabacchi bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewFornitore AS
SELECT F.IDFornitore, F.CodPriorita, F.Descrizione, F.RagioneSociale, F.Codice, F.Indirizzo, F.Citta, F.CAP,
       F.Provincia, F.IndirizzoMail, F.Telefono1, F.Telefono2, F.PartitaIVA, F.CodiceFiscale,
       F.CodTipoFileAnag, F.CodTipoFileDoc, F.CodTipoFileOrdini, F.PathFileAnag, F.PathFileDoc,
       F.PathFileOrdini, F.FileAnag, F.FileDoc, F.FileOrdini, F.DataImportAnag, F.IDUnitaMisuraAcq,
       F.FLPrezziCartone, F.FLVarArtInfo, F.IDSchemaPagForn, F.Referente1_Nominativo, F.Referente1_Titolo,
       F.Referente1_NumTelUff, F.Referente1_NumTelCell, F.Referente1_NumTelFax, F.Referente1_IndEMail,
       F.Referente2_Nominativo, F.Referente2_Titolo, F.Referente2_NumTelUff, F.Referente2_NumTelCell,
       F.Referente2_NumTelFax, F.Referente2_IndEMail, F.Referente3_Nominativo, F.Referente3_Titolo,
       F.Referente3_NumTelUff, F.Referente3_NumTelCell, F.Referente3_NumTelFax, F.Referente3_IndEMail,
       F.Referente4_Nominativo, F.Referente4_Titolo, F.Referente4_NumTelUff, F.Referente4_NumTelCell,
       F.Referente4_NumTelFax, F.Referente4_IndEMail, F.Referente5_Nominativo, F.Referente5_Titolo,
       F.Referente5_NumTelUff, F.Referente5_NumTelCell, F.Referente5_NumTelFax, F.Referente5_IndEMail, F.Nota,
       F.CC_Banca, F.CC_Filiale, F.CC_FilialeIndirizzo, F.CC_IBAN, F.FLCeDi, F.FLDocAcqNumAuto,
       F.FLDocAcqDataMovMerceNow, F.FLEstero, F.FLTabacchi, F.TimeStampCol
  FROM Fornitore F
GO

CREATE PROCEDURE uspInsFornitore
  @CodPriorita tinyint, @Descrizione nvarchar(100), @RagioneSociale nvarchar(100), @Codice nvarchar(20),
  @Indirizzo nvarchar(100), @Citta nvarchar(50), @CAP nvarchar(10), @Provincia nvarchar(5),
  @IndirizzoMail nvarchar(100), @Telefono1 nvarchar(30), @Telefono2 nvarchar(30), @PartitaIVA nvarchar(20),
  @CodiceFiscale nvarchar(20), @CodTipoFileAnag smallint, @CodTipoFileDoc smallint,
  @CodTipoFileOrdini smallint, @PathFileAnag nvarchar(255), @PathFileDoc nvarchar(255),
  @PathFileOrdini nvarchar(255), @FileAnag nvarchar(255), @FileDoc nvarchar(255), @FileOrdini nvarchar(255),
  @DataImportAnag datetime, @IDUnitaMisuraAcq int, @FLPrezziCartone bit, @FLVarArtInfo varbinary(max),
  @IDSchemaPagForn int, @Referente1_Nominativo nvarchar(100), @Referente1_Titolo nvarchar(50),
  @Referente1_NumTelUff nvarchar(30), @Referente1_NumTelCell nvarchar(30),
  @Referente1_NumTelFax nvarchar(30), @Referente1_IndEMail nvarchar(100),
  @Referente2_Nominativo nvarchar(100), @Referente2_Titolo nvarchar(50), @Referente2_NumTelUff nvarchar(30),
  @Referente2_NumTelCell nvarchar(30), @Referente2_NumTelFax nvarchar(30),
  @Referente2_IndEMail nvarchar(100), @Referente3_Nominativo nvarchar(100), @Referente3_Titolo nvarchar(50),
  @Referente3_NumTelUff nvarchar(30), @Referente3_NumTelCell nvarchar(30),
  @Referente3_NumTelFax nvarchar(30), @Referente3_IndEMail nvarchar(100),
  @Referente4_Nominativo nvarchar(100), @Referente4_Titolo nvarchar(50), @Referente4_NumTelUff nvarchar(30),
  @Referente4_NumTelCell nvarchar(30), @Referente4_NumTelFax nvarchar(30),
  @Referente4_IndEMail nvarchar(100), @Referente5_Nominativo nvarchar(100), @Referente5_Titolo nvarchar(50),
  @Referente5_NumTelUff nvarchar(30), @Referente5_NumTelCell nvarchar(30),
  @Referente5_NumTelFax nvarchar(30), @Referente5_IndEMail nvarchar(100), @Nota nvarchar(max),
  @CC_Banca nvarchar(100), @CC_Filiale nvarchar(100), @CC_FilialeIndirizzo nvarchar(200),
  @CC_IBAN nvarchar(34), @FLCeDi bit, @FLDocAcqNumAuto bit, @FLDocAcqDataMovMerceNow bit, @FLEstero bit,
  @FLTabacchi bit,
  @TimeStampCol binary(8) OUTPUT, @IDFornitore int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore (
    CodPriorita, Descrizione, RagioneSociale, Codice, Indirizzo, Citta, CAP, Provincia, IndirizzoMail,
    Telefono1, Telefono2, PartitaIVA, CodiceFiscale, CodTipoFileAnag, CodTipoFileDoc, CodTipoFileOrdini,
    PathFileAnag, PathFileDoc, PathFileOrdini, FileAnag, FileDoc, FileOrdini, DataImportAnag,
    IDUnitaMisuraAcq, FLPrezziCartone, FLVarArtInfo, IDSchemaPagForn, Referente1_Nominativo,
    Referente1_Titolo, Referente1_NumTelUff, Referente1_NumTelCell, Referente1_NumTelFax,
    Referente1_IndEMail, Referente2_Nominativo, Referente2_Titolo, Referente2_NumTelUff,
    Referente2_NumTelCell, Referente2_NumTelFax, Referente2_IndEMail, Referente3_Nominativo,
    Referente3_Titolo, Referente3_NumTelUff, Referente3_NumTelCell, Referente3_NumTelFax,
    Referente3_IndEMail, Referente4_Nominativo, Referente4_Titolo, Referente4_NumTelUff,
    Referente4_NumTelCell, Referente4_NumTelFax, Referente4_IndEMail, Referente5_Nominativo,
    Referente5_Titolo, Referente5_NumTelUff, Referente5_NumTelCell, Referente5_NumTelFax,
    Referente5_IndEMail, Nota, CC_Banca, CC_Filiale, CC_FilialeIndirizzo, CC_IBAN, FLCeDi, FLDocAcqNumAuto,
    FLDocAcqDataMovMerceNow, FLEstero, FLTabacchi)
  VALUES (
    @CodPriorita, @Descrizione, @RagioneSociale, @Codice, @Indirizzo, @Citta, @CAP, @Provincia,
    @IndirizzoMail, @Telefono1, @Telefono2, @PartitaIVA, @CodiceFiscale, @CodTipoFileAnag, @CodTipoFileDoc,
    @CodTipoFileOrdini, @PathFileAnag, @PathFileDoc, @PathFileOrdini, @FileAnag, @FileDoc, @FileOrdini,
    @DataImportAnag, @IDUnitaMisuraAcq, @FLPrezziCartone, @FLVarArtInfo, @IDSchemaPagForn,
    @Referente1_Nominativo, @Referente1_Titolo, @Referente1_NumTelUff, @Referente1_NumTelCell,
    @Referente1_NumTelFax, @Referente1_IndEMail, @Referente2_Nominativo, @Referente2_Titolo,
    @Referente2_NumTelUff, @Referente2_NumTelCell, @Referente2_NumTelFax, @Referente2_IndEMail,
    @Referente3_Nominativo, @Referente3_Titolo, @Referente3_NumTelUff, @Referente3_NumTelCell,
    @Referente3_NumTelFax, @Referente3_IndEMail, @Referente4_Nominativo, @Referente4_Titolo,
    @Referente4_NumTelUff, @Referente4_NumTelCell, @Referente4_NumTelFax, @Referente4_IndEMail,
    @Referente5_Nominativo, @Referente5_Titolo, @Referente5_NumTelUff, @Referente5_NumTelCell,
    @Referente5_NumTelFax, @Referente5_IndEMail, @Nota, @CC_Banca, @CC_Filiale, @CC_FilialeIndirizzo,
    @CC_IBAN, @FLCeDi, @FLDocAcqNumAuto, @FLDocAcqDataMovMerceNow, @FLEstero, @FLTabacchi);
  SET @IDFornitore = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore WHERE IDFornitore = @IDFornitore;
END
GO

CREATE PROCEDURE uspUpdFornitore
  @IDFornitore int,
  @CodPriorita tinyint, @Descrizione nvarchar(100), @RagioneSociale nvarchar(100), @Codice nvarchar(20),
  @Indirizzo nvarchar(100), @Citta nvarchar(50), @CAP nvarchar(10), @Provincia nvarchar(5),
  @IndirizzoMail nvarchar(100), @Telefono1 nvarchar(30), @Telefono2 nvarchar(30), @PartitaIVA nvarchar(20),
  @CodiceFiscale nvarchar(20), @CodTipoFileAnag smallint, @CodTipoFileDoc smallint,
  @CodTipoFileOrdini smallint, @PathFileAnag nvarchar(255), @PathFileDoc nvarchar(255),
  @PathFileOrdini nvarchar(255), @FileAnag nvarchar(255), @FileDoc nvarchar(255), @FileOrdini nvarchar(255),
  @DataImportAnag datetime, @IDUnitaMisuraAcq int, @FLPrezziCartone bit, @FLVarArtInfo varbinary(max),
  @IDSchemaPagForn int, @Referente1_Nominativo nvarchar(100), @Referente1_Titolo nvarchar(50),
  @Referente1_NumTelUff nvarchar(30), @Referente1_NumTelCell nvarchar(30),
  @Referente1_NumTelFax nvarchar(30), @Referente1_IndEMail nvarchar(100),
  @Referente2_Nominativo nvarchar(100), @Referente2_Titolo nvarchar(50), @Referente2_NumTelUff nvarchar(30),
  @Referente2_NumTelCell nvarchar(30), @Referente2_NumTelFax nvarchar(30),
  @Referente2_IndEMail nvarchar(100), @Referente3_Nominativo nvarchar(100), @Referente3_Titolo nvarchar(50),
  @Referente3_NumTelUff nvarchar(30), @Referente3_NumTelCell nvarchar(30),
  @Referente3_NumTelFax nvarchar(30), @Referente3_IndEMail nvarchar(100),
  @Referente4_Nominativo nvarchar(100), @Referente4_Titolo nvarchar(50), @Referente4_NumTelUff nvarchar(30),
  @Referente4_NumTelCell nvarchar(30), @Referente4_NumTelFax nvarchar(30),
  @Referente4_IndEMail nvarchar(100), @Referente5_Nominativo nvarchar(100), @Referente5_Titolo nvarchar(50),
  @Referente5_NumTelUff nvarchar(30), @Referente5_NumTelCell nvarchar(30),
  @Referente5_NumTelFax nvarchar(30), @Referente5_IndEMail nvarchar(100), @Nota nvarchar(max),
  @CC_Banca nvarchar(100), @CC_Filiale nvarchar(100), @CC_FilialeIndirizzo nvarchar(200),
  @CC_IBAN nvarchar(34), @FLCeDi bit, @FLDocAcqNumAuto bit, @FLDocAcqDataMovMerceNow bit, @FLEstero bit,
  @FLTabacchi bit,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore SET
      CodPriorita = @CodPriorita, Descrizione = @Descrizione, RagioneSociale = @RagioneSociale,
      Codice = @Codice, Indirizzo = @Indirizzo, Citta = @Citta, CAP = @CAP, Provincia = @Provincia,
      IndirizzoMail = @IndirizzoMail, Telefono1 = @Telefono1, Telefono2 = @Telefono2,
      PartitaIVA = @PartitaIVA, CodiceFiscale = @CodiceFiscale, CodTipoFileAnag = @CodTipoFileAnag,
      CodTipoFileDoc = @CodTipoFileDoc, CodTipoFileOrdini = @CodTipoFileOrdini, PathFileAnag = @PathFileAnag,
      PathFileDoc = @PathFileDoc, PathFileOrdini = @PathFileOrdini, FileAnag = @FileAnag, FileDoc = @FileDoc,
      FileOrdini = @FileOrdini, DataImportAnag = @DataImportAnag, IDUnitaMisuraAcq = @IDUnitaMisuraAcq,
      FLPrezziCartone = @FLPrezziCartone, FLVarArtInfo = @FLVarArtInfo, IDSchemaPagForn = @IDSchemaPagForn,
      Referente1_Nominativo = @Referente1_Nominativo, Referente1_Titolo = @Referente1_Titolo,
      Referente1_NumTelUff = @Referente1_NumTelUff, Referente1_NumTelCell = @Referente1_NumTelCell,
      Referente1_NumTelFax = @Referente1_NumTelFax, Referente1_IndEMail = @Referente1_IndEMail,
      Referente2_Nominativo = @Referente2_Nominativo, Referente2_Titolo = @Referente2_Titolo,
      Referente2_NumTelUff = @Referente2_NumTelUff, Referente2_NumTelCell = @Referente2_NumTelCell,
      Referente2_NumTelFax = @Referente2_NumTelFax, Referente2_IndEMail = @Referente2_IndEMail,
      Referente3_Nominativo = @Referente3_Nominativo, Referente3_Titolo = @Referente3_Titolo,
      Referente3_NumTelUff = @Referente3_NumTelUff, Referente3_NumTelCell = @Referente3_NumTelCell,
      Referente3_NumTelFax = @Referente3_NumTelFax, Referente3_IndEMail = @Referente3_IndEMail,
      Referente4_Nominativo = @Referente4_Nominativo, Referente4_Titolo = @Referente4_Titolo,
      Referente4_NumTelUff = @Referente4_NumTelUff, Referente4_NumTelCell = @Referente4_NumTelCell,
      Referente4_NumTelFax = @Referente4_NumTelFax, Referente4_IndEMail = @Referente4_IndEMail,
      Referente5_Nominativo = @Referente5_Nominativo, Referente5_Titolo = @Referente5_Titolo,
      Referente5_NumTelUff = @Referente5_NumTelUff, Referente5_NumTelCell = @Referente5_NumTelCell,
      Referente5_NumTelFax = @Referente5_NumTelFax, Referente5_IndEMail = @Referente5_IndEMail, Nota = @Nota,
      CC_Banca = @CC_Banca, CC_Filiale = @CC_Filiale, CC_FilialeIndirizzo = @CC_FilialeIndirizzo,
      CC_IBAN = @CC_IBAN, FLCeDi = @FLCeDi, FLDocAcqNumAuto = @FLDocAcqNumAuto,
      FLDocAcqDataMovMerceNow = @FLDocAcqDataMovMerceNow, FLEstero = @FLEstero, FLTabacchi = @FLTabacchi
   WHERE IDFornitore = @IDFornitore AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Fornitore: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore WHERE IDFornitore = @IDFornitore;
END
GO

CREATE PROCEDURE uspDelFornitore
  @IDFornitore int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore WHERE IDFornitore = @IDFornitore AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Fornitore: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- FornPuntiVendita (a supplier's settings for one store) ---------------------------------------------

CREATE TABLE Fornitore_PuntoVendita (
  IDPVForn bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDFornitore int NOT NULL,
  IDPV int NOT NULL,
  CodIDMercato nvarchar(50) NOT NULL DEFAULT (''),
  GiorniConsegna int NOT NULL DEFAULT (0),
  DocAcqCostoAggPerc decimal(18,4) NOT NULL DEFAULT (0),
  DocAcqCostoAggVal decimal(18,4) NOT NULL DEFAULT (0),
  DocAcqScontoPerc decimal(18,4) NOT NULL DEFAULT (0),
  DocAcqScontoVal decimal(18,4) NOT NULL DEFAULT (0),
  DocAcqSpeseTrasportoPerc decimal(18,4) NOT NULL DEFAULT (0),
  DocAcqSpeseTrasportoVal decimal(18,4) NOT NULL DEFAULT (0),
  FLOrdinePezzi bit NOT NULL DEFAULT (0),
  CodTipoTrasmOrdine int NOT NULL DEFAULT (0),
  Ordini_IndirizzoMail nvarchar(100) NOT NULL DEFAULT (''),
  Ordini_FTPCheckUploadSize bit NOT NULL DEFAULT (0),
  Ordini_FTPNumRetry tinyint NOT NULL DEFAULT (0),
  Ordini_FTPOverwrite bit NOT NULL DEFAULT (0),
  Ordini_FTPPassive bit NOT NULL DEFAULT (0),
  Ordini_FTPServerAddress nvarchar(255) NOT NULL DEFAULT (''),
  Ordini_FTPServerRoot nvarchar(255) NOT NULL DEFAULT (''),
  Ordini_FTPUserName nvarchar(100) NOT NULL DEFAULT (''),
  Ordini_FTPUserPwd nvarchar(255) NOT NULL DEFAULT (''),
  Ordini_FTPTimeOut smallint NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewFornitore_PuntoVendita AS
SELECT FP.IDPVForn, FP.IDFornitore, FP.IDPV, FP.CodIDMercato, FP.GiorniConsegna, FP.DocAcqCostoAggPerc,
       FP.DocAcqCostoAggVal, FP.DocAcqScontoPerc, FP.DocAcqScontoVal, FP.DocAcqSpeseTrasportoPerc,
       FP.DocAcqSpeseTrasportoVal, FP.FLOrdinePezzi, FP.CodTipoTrasmOrdine, FP.Ordini_IndirizzoMail,
       FP.Ordini_FTPCheckUploadSize, FP.Ordini_FTPNumRetry, FP.Ordini_FTPOverwrite, FP.Ordini_FTPPassive,
       FP.Ordini_FTPServerAddress, FP.Ordini_FTPServerRoot, FP.Ordini_FTPUserName, FP.Ordini_FTPUserPwd,
       FP.Ordini_FTPTimeOut, FP.TimeStampCol,
       N'' AS DescrTipoTrasmOrdine
  FROM Fornitore_PuntoVendita FP
GO

CREATE PROCEDURE uspInsFornPV
  @IDFornitore int, @IDPV int, @CodIDMercato nvarchar(50), @GiorniConsegna int,
  @DocAcqCostoAggPerc decimal(18,4), @DocAcqCostoAggVal decimal(18,4), @DocAcqScontoPerc decimal(18,4),
  @DocAcqScontoVal decimal(18,4), @DocAcqSpeseTrasportoPerc decimal(18,4),
  @DocAcqSpeseTrasportoVal decimal(18,4), @FLOrdinePezzi bit, @CodTipoTrasmOrdine int,
  @Ordini_IndirizzoMail nvarchar(100), @Ordini_FTPCheckUploadSize bit, @Ordini_FTPNumRetry tinyint,
  @Ordini_FTPOverwrite bit, @Ordini_FTPPassive bit, @Ordini_FTPServerAddress nvarchar(255),
  @Ordini_FTPServerRoot nvarchar(255), @Ordini_FTPUserName nvarchar(100), @Ordini_FTPUserPwd nvarchar(255),
  @Ordini_FTPTimeOut smallint,
  @TimeStampCol binary(8) OUTPUT, @IDPVForn bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore_PuntoVendita (
    IDFornitore, IDPV, CodIDMercato, GiorniConsegna, DocAcqCostoAggPerc, DocAcqCostoAggVal, DocAcqScontoPerc,
    DocAcqScontoVal, DocAcqSpeseTrasportoPerc, DocAcqSpeseTrasportoVal, FLOrdinePezzi, CodTipoTrasmOrdine,
    Ordini_IndirizzoMail, Ordini_FTPCheckUploadSize, Ordini_FTPNumRetry, Ordini_FTPOverwrite,
    Ordini_FTPPassive, Ordini_FTPServerAddress, Ordini_FTPServerRoot, Ordini_FTPUserName, Ordini_FTPUserPwd,
    Ordini_FTPTimeOut)
  VALUES (
    @IDFornitore, @IDPV, @CodIDMercato, @GiorniConsegna, @DocAcqCostoAggPerc, @DocAcqCostoAggVal,
    @DocAcqScontoPerc, @DocAcqScontoVal, @DocAcqSpeseTrasportoPerc, @DocAcqSpeseTrasportoVal, @FLOrdinePezzi,
    @CodTipoTrasmOrdine, @Ordini_IndirizzoMail, @Ordini_FTPCheckUploadSize, @Ordini_FTPNumRetry,
    @Ordini_FTPOverwrite, @Ordini_FTPPassive, @Ordini_FTPServerAddress, @Ordini_FTPServerRoot,
    @Ordini_FTPUserName, @Ordini_FTPUserPwd, @Ordini_FTPTimeOut);
  SET @IDPVForn = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PuntoVendita WHERE IDPVForn = @IDPVForn;
END
GO

CREATE PROCEDURE uspUpdFornPV
  @IDPVForn bigint,
  @IDFornitore int, @IDPV int, @CodIDMercato nvarchar(50), @GiorniConsegna int,
  @DocAcqCostoAggPerc decimal(18,4), @DocAcqCostoAggVal decimal(18,4), @DocAcqScontoPerc decimal(18,4),
  @DocAcqScontoVal decimal(18,4), @DocAcqSpeseTrasportoPerc decimal(18,4),
  @DocAcqSpeseTrasportoVal decimal(18,4), @FLOrdinePezzi bit, @CodTipoTrasmOrdine int,
  @Ordini_IndirizzoMail nvarchar(100), @Ordini_FTPCheckUploadSize bit, @Ordini_FTPNumRetry tinyint,
  @Ordini_FTPOverwrite bit, @Ordini_FTPPassive bit, @Ordini_FTPServerAddress nvarchar(255),
  @Ordini_FTPServerRoot nvarchar(255), @Ordini_FTPUserName nvarchar(100), @Ordini_FTPUserPwd nvarchar(255),
  @Ordini_FTPTimeOut smallint,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore_PuntoVendita SET
      IDFornitore = @IDFornitore, IDPV = @IDPV, CodIDMercato = @CodIDMercato,
      GiorniConsegna = @GiorniConsegna, DocAcqCostoAggPerc = @DocAcqCostoAggPerc,
      DocAcqCostoAggVal = @DocAcqCostoAggVal, DocAcqScontoPerc = @DocAcqScontoPerc,
      DocAcqScontoVal = @DocAcqScontoVal, DocAcqSpeseTrasportoPerc = @DocAcqSpeseTrasportoPerc,
      DocAcqSpeseTrasportoVal = @DocAcqSpeseTrasportoVal, FLOrdinePezzi = @FLOrdinePezzi,
      CodTipoTrasmOrdine = @CodTipoTrasmOrdine, Ordini_IndirizzoMail = @Ordini_IndirizzoMail,
      Ordini_FTPCheckUploadSize = @Ordini_FTPCheckUploadSize, Ordini_FTPNumRetry = @Ordini_FTPNumRetry,
      Ordini_FTPOverwrite = @Ordini_FTPOverwrite, Ordini_FTPPassive = @Ordini_FTPPassive,
      Ordini_FTPServerAddress = @Ordini_FTPServerAddress, Ordini_FTPServerRoot = @Ordini_FTPServerRoot,
      Ordini_FTPUserName = @Ordini_FTPUserName, Ordini_FTPUserPwd = @Ordini_FTPUserPwd,
      Ordini_FTPTimeOut = @Ordini_FTPTimeOut
   WHERE IDPVForn = @IDPVForn AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Fornitore_PuntoVendita: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PuntoVendita WHERE IDPVForn = @IDPVForn;
END
GO

CREATE PROCEDURE uspDelFornPV
  @IDPVForn bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore_PuntoVendita WHERE IDPVForn = @IDPVForn AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Fornitore_PuntoVendita: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- GruppiArticoli (article groups) -------------------------------------------------------------------

CREATE TABLE GruppoArticoli (
  IDGruppoArt int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  TimeStampCol rowversion NOT NULL
)
GO

CREATE PROCEDURE uspInsGruppoArt
  @Codice nvarchar(20), @Descrizione nvarchar(100),
  @TimeStampCol binary(8) OUTPUT, @IDGruppoArt int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO GruppoArticoli (
    Codice, Descrizione)
  VALUES (
    @Codice, @Descrizione);
  SET @IDGruppoArt = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM GruppoArticoli WHERE IDGruppoArt = @IDGruppoArt;
END
GO

CREATE PROCEDURE uspUpdGruppoArt
  @IDGruppoArt int,
  @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE GruppoArticoli SET
      Codice = @Codice, Descrizione = @Descrizione
   WHERE IDGruppoArt = @IDGruppoArt AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('GruppoArticoli: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM GruppoArticoli WHERE IDGruppoArt = @IDGruppoArt;
END
GO

CREATE PROCEDURE uspDelGruppoArt
  @IDGruppoArt int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM GruppoArticoli WHERE IDGruppoArt = @IDGruppoArt AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('GruppoArticoli: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- FornDepositi (a supplier's depots) ----------------------------------------------------------------

CREATE TABLE Fornitore_Depositi (
  IDDepositoForn int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDFornitore int NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  Codice nvarchar(20) NOT NULL,
  IDReparti nvarchar(1000) NOT NULL DEFAULT (''),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE PROCEDURE uspInsDepositoForn
  @IDFornitore int, @Descrizione nvarchar(100), @Codice nvarchar(20), @IDReparti nvarchar(1000),
  @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDDepositoForn int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore_Depositi (
    IDFornitore, Descrizione, Codice, IDReparti, Nota)
  VALUES (
    @IDFornitore, @Descrizione, @Codice, @IDReparti, @Nota);
  SET @IDDepositoForn = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Depositi WHERE IDDepositoForn = @IDDepositoForn;
END
GO

CREATE PROCEDURE uspUpdDepositoForn
  @IDDepositoForn int,
  @IDFornitore int, @Descrizione nvarchar(100), @Codice nvarchar(20), @IDReparti nvarchar(1000),
  @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore_Depositi SET
      IDFornitore = @IDFornitore, Descrizione = @Descrizione, Codice = @Codice, IDReparti = @IDReparti,
      Nota = @Nota
   WHERE IDDepositoForn = @IDDepositoForn AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Fornitore_Depositi: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Depositi WHERE IDDepositoForn = @IDDepositoForn;
END
GO

CREATE PROCEDURE uspDelDepositoForn
  @IDDepositoForn int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore_Depositi WHERE IDDepositoForn = @IDDepositoForn AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Fornitore_Depositi: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO
