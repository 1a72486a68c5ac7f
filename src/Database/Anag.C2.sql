-- Group C2 schema: customers (ClienteFatturazione) and their delivery destinations
-- (ClienteFatturazione_Destinazioni), bank accounts (ContoCorrente), producers (Produttore), price clusters
-- (ClusterPrezzi) and order priorities (PrioritaOrdini). Batches are separated by GO; the style is that of
-- Anag.sql (a stale row version raises an error). The views join by name Nazione (group C1).

-- ClientiFatt (customers) ----------------------------------------------------------------------------

-- viewAgente (Anag.sql) counts these rows by IDAgente. FLEsportato is set by SetExportFlag only.
CREATE TABLE ClienteFatturazione (
  IDClienteFatt int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  RagioneSociale nvarchar(100) NOT NULL DEFAULT (''),
  Cognome nvarchar(100) NOT NULL DEFAULT (''),
  Indirizzo nvarchar(100) NOT NULL DEFAULT (''),
  Citta nvarchar(50) NOT NULL DEFAULT (''),
  Provincia nvarchar(5) NOT NULL DEFAULT (''),
  CAP nvarchar(10) NOT NULL DEFAULT (''),
  IDNazione int NOT NULL DEFAULT (-1),
  PartitaIVA nvarchar(20) NOT NULL DEFAULT (''),
  CodiceFiscale nvarchar(20) NOT NULL DEFAULT (''),
  Telefono nvarchar(30) NOT NULL DEFAULT (''),
  Telefono2 nvarchar(30) NOT NULL DEFAULT (''),
  Telefono3 nvarchar(30) NOT NULL DEFAULT (''),
  IndirizzoEMail nvarchar(100) NOT NULL DEFAULT (''),
  IDAssortimentoArt int NOT NULL DEFAULT (-1),
  IDSchemaPagClienteFatt int NOT NULL DEFAULT (-1),
  IDClusterPrezzi int NOT NULL DEFAULT (-1),
  CodPrezzo smallint NOT NULL DEFAULT (0),
  ScontoPerc nvarchar(50) NOT NULL DEFAULT (''),
  FLSoloOrdini bit NOT NULL DEFAULT (0),
  FLExportListinoArt bit NOT NULL DEFAULT (0),
  FatturaPA_CodTipo smallint NOT NULL DEFAULT (0),
  FatturaPA_IDNazione int NOT NULL DEFAULT (-1),
  FatturaPA_Codice nvarchar(10) NOT NULL DEFAULT (''),
  FatturaPA_CodEsigibilitaIVA smallint NOT NULL DEFAULT (0),
  FatturaPA_IndirizzoPEC nvarchar(100) NOT NULL DEFAULT (''),
  Portale_FLEnable bit NOT NULL DEFAULT (0),
  Portale_Password nvarchar(200) NOT NULL DEFAULT (''),
  Portale_CodLingua smallint NOT NULL DEFAULT (0),
  IDPrioritaOrdini int NOT NULL DEFAULT (-1),
  DocVendExport_CodTipo smallint NOT NULL DEFAULT (0),
  DocVendExport_Path nvarchar(260) NOT NULL DEFAULT (''),
  DocVendExport_IDArtTipoCodAlt int NOT NULL DEFAULT (-1),
  FLPrezziNettoIVA bit NOT NULL DEFAULT (0),
  FLDocVendCreaNoteRif bit NOT NULL DEFAULT (0),
  CodTipoStampaDDT smallint NOT NULL DEFAULT (0),
  InfoExport nvarchar(max) NULL,
  IDAgente int NOT NULL DEFAULT (-1),
  NotaAllergie nvarchar(max) NULL,
  NotaDocVend nvarchar(max) NULL,
  Nota nvarchar(max) NULL,
  FLEsportato bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewClienteFatturazione AS
SELECT C.IDClienteFatt, C.Codice, C.Descrizione, C.RagioneSociale, C.Cognome, C.Indirizzo, C.Citta,
       C.Provincia, C.CAP, C.IDNazione, C.PartitaIVA, C.CodiceFiscale, C.Telefono, C.Telefono2,
       C.Telefono3, C.IndirizzoEMail, C.IDAssortimentoArt, C.IDSchemaPagClienteFatt, C.IDClusterPrezzi,
       C.CodPrezzo, C.ScontoPerc, C.FLSoloOrdini, C.FLExportListinoArt, C.FatturaPA_CodTipo,
       C.FatturaPA_IDNazione, C.FatturaPA_Codice, C.FatturaPA_CodEsigibilitaIVA, C.FatturaPA_IndirizzoPEC,
       C.Portale_FLEnable, C.Portale_Password, C.Portale_CodLingua, C.IDPrioritaOrdini,
       C.DocVendExport_CodTipo, C.DocVendExport_Path, C.DocVendExport_IDArtTipoCodAlt, C.FLPrezziNettoIVA,
       C.FLDocVendCreaNoteRif, C.CodTipoStampaDDT, C.InfoExport, C.IDAgente, C.NotaAllergie, C.NotaDocVend,
       C.Nota, C.FLEsportato, C.TimeStampCol,
       RTRIM(CONCAT(C.RagioneSociale, ' ', C.Cognome)) AS Nominativo, ISNULL(N.Sigla, '') AS SiglaNazione,
       ISNULL(NF.Sigla, '') AS FatturaPA_SiglaNazione, ISNULL(CP.Codice, '') AS CodClusterPrezzi
  FROM ClienteFatturazione C
  LEFT JOIN Nazione N ON N.IDNazione = C.IDNazione
  LEFT JOIN Nazione NF ON NF.IDNazione = C.FatturaPA_IDNazione
  LEFT JOIN ClusterPrezzi CP ON CP.IDClusterPrezzi = C.IDClusterPrezzi
GO

CREATE PROCEDURE uspInsClienteFatt
  @Codice nvarchar(20), @Descrizione nvarchar(100), @RagioneSociale nvarchar(100), @Cognome nvarchar(100),
  @Indirizzo nvarchar(100), @Citta nvarchar(50), @Provincia nvarchar(5), @CAP nvarchar(10), @IDNazione int,
  @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20), @Telefono nvarchar(30), @Telefono2 nvarchar(30),
  @Telefono3 nvarchar(30), @IndirizzoEMail nvarchar(100), @IDAssortimentoArt int,
  @IDSchemaPagClienteFatt int, @IDClusterPrezzi int, @CodPrezzo smallint, @ScontoPerc nvarchar(50),
  @FLSoloOrdini bit, @FLExportListinoArt bit, @FatturaPA_CodTipo smallint, @FatturaPA_IDNazione int,
  @FatturaPA_Codice nvarchar(10), @FatturaPA_CodEsigibilitaIVA smallint,
  @FatturaPA_IndirizzoPEC nvarchar(100), @Portale_FLEnable bit, @Portale_Password nvarchar(200),
  @Portale_CodLingua smallint, @IDPrioritaOrdini int, @DocVendExport_CodTipo smallint,
  @DocVendExport_Path nvarchar(260), @DocVendExport_IDArtTipoCodAlt int, @FLPrezziNettoIVA bit,
  @FLDocVendCreaNoteRif bit, @CodTipoStampaDDT smallint, @InfoExport nvarchar(max), @IDAgente int,
  @NotaAllergie nvarchar(max), @NotaDocVend nvarchar(max), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDClienteFatt int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ClienteFatturazione (
    Codice, Descrizione, RagioneSociale, Cognome, Indirizzo, Citta, Provincia, CAP, IDNazione, PartitaIVA,
    CodiceFiscale, Telefono, Telefono2, Telefono3, IndirizzoEMail, IDAssortimentoArt,
    IDSchemaPagClienteFatt, IDClusterPrezzi, CodPrezzo, ScontoPerc, FLSoloOrdini, FLExportListinoArt,
    FatturaPA_CodTipo, FatturaPA_IDNazione, FatturaPA_Codice, FatturaPA_CodEsigibilitaIVA,
    FatturaPA_IndirizzoPEC, Portale_FLEnable, Portale_Password, Portale_CodLingua, IDPrioritaOrdini,
    DocVendExport_CodTipo, DocVendExport_Path, DocVendExport_IDArtTipoCodAlt, FLPrezziNettoIVA,
    FLDocVendCreaNoteRif, CodTipoStampaDDT, InfoExport, IDAgente, NotaAllergie, NotaDocVend, Nota)
  VALUES (
    @Codice, @Descrizione, @RagioneSociale, @Cognome, @Indirizzo, @Citta, @Provincia, @CAP, @IDNazione,
    @PartitaIVA, @CodiceFiscale, @Telefono, @Telefono2, @Telefono3, @IndirizzoEMail, @IDAssortimentoArt,
    @IDSchemaPagClienteFatt, @IDClusterPrezzi, @CodPrezzo, @ScontoPerc, @FLSoloOrdini, @FLExportListinoArt,
    @FatturaPA_CodTipo, @FatturaPA_IDNazione, @FatturaPA_Codice, @FatturaPA_CodEsigibilitaIVA,
    @FatturaPA_IndirizzoPEC, @Portale_FLEnable, @Portale_Password, @Portale_CodLingua, @IDPrioritaOrdini,
    @DocVendExport_CodTipo, @DocVendExport_Path, @DocVendExport_IDArtTipoCodAlt, @FLPrezziNettoIVA,
    @FLDocVendCreaNoteRif, @CodTipoStampaDDT, @InfoExport, @IDAgente, @NotaAllergie, @NotaDocVend, @Nota);
  SET @IDClienteFatt = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione WHERE IDClienteFatt = @IDClienteFatt;
END
GO

CREATE PROCEDURE uspUpdClienteFatt
  @IDClienteFatt int, @Codice nvarchar(20), @Descrizione nvarchar(100), @RagioneSociale nvarchar(100),
  @Cognome nvarchar(100), @Indirizzo nvarchar(100), @Citta nvarchar(50), @Provincia nvarchar(5),
  @CAP nvarchar(10), @IDNazione int, @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20),
  @Telefono nvarchar(30), @Telefono2 nvarchar(30), @Telefono3 nvarchar(30), @IndirizzoEMail nvarchar(100),
  @IDAssortimentoArt int, @IDSchemaPagClienteFatt int, @IDClusterPrezzi int, @CodPrezzo smallint,
  @ScontoPerc nvarchar(50), @FLSoloOrdini bit, @FLExportListinoArt bit, @FatturaPA_CodTipo smallint,
  @FatturaPA_IDNazione int, @FatturaPA_Codice nvarchar(10), @FatturaPA_CodEsigibilitaIVA smallint,
  @FatturaPA_IndirizzoPEC nvarchar(100), @Portale_FLEnable bit, @Portale_Password nvarchar(200),
  @Portale_CodLingua smallint, @IDPrioritaOrdini int, @DocVendExport_CodTipo smallint,
  @DocVendExport_Path nvarchar(260), @DocVendExport_IDArtTipoCodAlt int, @FLPrezziNettoIVA bit,
  @FLDocVendCreaNoteRif bit, @CodTipoStampaDDT smallint, @InfoExport nvarchar(max), @IDAgente int,
  @NotaAllergie nvarchar(max), @NotaDocVend nvarchar(max), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ClienteFatturazione SET
    Codice = @Codice, Descrizione = @Descrizione, RagioneSociale = @RagioneSociale, Cognome = @Cognome,
    Indirizzo = @Indirizzo, Citta = @Citta, Provincia = @Provincia, CAP = @CAP, IDNazione = @IDNazione,
    PartitaIVA = @PartitaIVA, CodiceFiscale = @CodiceFiscale, Telefono = @Telefono, Telefono2 = @Telefono2,
    Telefono3 = @Telefono3, IndirizzoEMail = @IndirizzoEMail, IDAssortimentoArt = @IDAssortimentoArt,
    IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt, IDClusterPrezzi = @IDClusterPrezzi,
    CodPrezzo = @CodPrezzo, ScontoPerc = @ScontoPerc, FLSoloOrdini = @FLSoloOrdini,
    FLExportListinoArt = @FLExportListinoArt, FatturaPA_CodTipo = @FatturaPA_CodTipo,
    FatturaPA_IDNazione = @FatturaPA_IDNazione, FatturaPA_Codice = @FatturaPA_Codice,
    FatturaPA_CodEsigibilitaIVA = @FatturaPA_CodEsigibilitaIVA,
    FatturaPA_IndirizzoPEC = @FatturaPA_IndirizzoPEC, Portale_FLEnable = @Portale_FLEnable,
    Portale_Password = @Portale_Password, Portale_CodLingua = @Portale_CodLingua,
    IDPrioritaOrdini = @IDPrioritaOrdini, DocVendExport_CodTipo = @DocVendExport_CodTipo,
    DocVendExport_Path = @DocVendExport_Path,
    DocVendExport_IDArtTipoCodAlt = @DocVendExport_IDArtTipoCodAlt, FLPrezziNettoIVA = @FLPrezziNettoIVA,
    FLDocVendCreaNoteRif = @FLDocVendCreaNoteRif, CodTipoStampaDDT = @CodTipoStampaDDT,
    InfoExport = @InfoExport, IDAgente = @IDAgente, NotaAllergie = @NotaAllergie,
    NotaDocVend = @NotaDocVend, Nota = @Nota
   WHERE IDClienteFatt = @IDClienteFatt AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClienteFatturazione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione WHERE IDClienteFatt = @IDClienteFatt;
END
GO

CREATE PROCEDURE uspDelClienteFatt
  @IDClienteFatt int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ClienteFatturazione WHERE IDClienteFatt = @IDClienteFatt AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClienteFatturazione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- ClienteFattDestinazioni (customers' delivery destinations) -----------------------------------------

CREATE TABLE ClienteFatturazione_Destinazioni (
  IDClienteFattDest int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDClienteFatt int NOT NULL DEFAULT (-1),
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  Citta nvarchar(50) NOT NULL DEFAULT (''),
  CAP nvarchar(10) NOT NULL DEFAULT (''),
  SiglaProv nvarchar(5) NOT NULL DEFAULT (''),
  Indirizzo nvarchar(100) NOT NULL DEFAULT (''),
  IDNazione int NOT NULL DEFAULT (-1),
  Telefono nvarchar(30) NOT NULL DEFAULT (''),
  IndirizzoEmail nvarchar(100) NOT NULL DEFAULT (''),
  RagioneSociale nvarchar(100) NOT NULL DEFAULT (''),
  PortaleB2B_Password nvarchar(200) NOT NULL DEFAULT (''),
  IDPV int NOT NULL DEFAULT (-1),
  InfoExport nvarchar(max) NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewClienteFatturazione_Destinazioni AS
SELECT D.IDClienteFattDest, D.IDClienteFatt, D.Codice, D.Descrizione, D.Citta, D.CAP, D.SiglaProv,
       D.Indirizzo, D.IDNazione, D.Telefono, D.IndirizzoEmail, D.RagioneSociale, D.PortaleB2B_Password,
       D.IDPV, D.InfoExport, D.Nota, D.TimeStampCol,
       CONCAT(D.Indirizzo, ' - ', D.CAP, ' ', D.Citta, ' (', D.SiglaProv, ')') AS IndirizzoCompleto
  FROM ClienteFatturazione_Destinazioni D
GO

CREATE PROCEDURE uspInsClienteFattDestinazione
  @IDClienteFatt int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Citta nvarchar(50),
  @CAP nvarchar(10), @SiglaProv nvarchar(5), @Indirizzo nvarchar(100), @IDNazione int,
  @Telefono nvarchar(30), @IndirizzoEmail nvarchar(100), @RagioneSociale nvarchar(100),
  @PortaleB2B_Password nvarchar(200), @IDPV int, @InfoExport nvarchar(max), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDClienteFattDest int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ClienteFatturazione_Destinazioni (
    IDClienteFatt, Codice, Descrizione, Citta, CAP, SiglaProv, Indirizzo, IDNazione, Telefono,
    IndirizzoEmail, RagioneSociale, PortaleB2B_Password, IDPV, InfoExport, Nota)
  VALUES (
    @IDClienteFatt, @Codice, @Descrizione, @Citta, @CAP, @SiglaProv, @Indirizzo, @IDNazione, @Telefono,
    @IndirizzoEmail, @RagioneSociale, @PortaleB2B_Password, @IDPV, @InfoExport, @Nota);
  SET @IDClienteFattDest = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @IDClienteFattDest;
END
GO

CREATE PROCEDURE uspUpdClienteFattDestinazione
  @IDClienteFattDest int, @IDClienteFatt int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @Citta nvarchar(50), @CAP nvarchar(10), @SiglaProv nvarchar(5), @Indirizzo nvarchar(100), @IDNazione int,
  @Telefono nvarchar(30), @IndirizzoEmail nvarchar(100), @RagioneSociale nvarchar(100),
  @PortaleB2B_Password nvarchar(200), @IDPV int, @InfoExport nvarchar(max), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ClienteFatturazione_Destinazioni SET
    IDClienteFatt = @IDClienteFatt, Codice = @Codice, Descrizione = @Descrizione, Citta = @Citta,
    CAP = @CAP, SiglaProv = @SiglaProv, Indirizzo = @Indirizzo, IDNazione = @IDNazione,
    Telefono = @Telefono, IndirizzoEmail = @IndirizzoEmail, RagioneSociale = @RagioneSociale,
    PortaleB2B_Password = @PortaleB2B_Password, IDPV = @IDPV, InfoExport = @InfoExport, Nota = @Nota
   WHERE IDClienteFattDest = @IDClienteFattDest AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClienteFatturazione_Destinazioni: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @IDClienteFattDest;
END
GO

CREATE PROCEDURE uspDelClienteFattDestinazione
  @IDClienteFattDest int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ClienteFatturazione_Destinazioni WHERE IDClienteFattDest = @IDClienteFattDest AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClienteFatturazione_Destinazioni: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- ContiCorrente (bank accounts) ----------------------------------------------------------------------

CREATE TABLE ContoCorrente (
  IDContoCorrente int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  IBAN nvarchar(34) NOT NULL DEFAULT (''),
  ABI nvarchar(5) NOT NULL DEFAULT (''),
  CAB nvarchar(5) NOT NULL DEFAULT (''),
  Conto nvarchar(20) NOT NULL DEFAULT (''),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE PROCEDURE uspInsContoCorrente
  @Codice nvarchar(20), @Descrizione nvarchar(100), @IBAN nvarchar(34), @ABI nvarchar(5), @CAB nvarchar(5),
  @Conto nvarchar(20), @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT, @IDContoCorrente int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ContoCorrente (
    Codice, Descrizione, IBAN, ABI, CAB, Conto, Nota)
  VALUES (
    @Codice, @Descrizione, @IBAN, @ABI, @CAB, @Conto, @Nota);
  SET @IDContoCorrente = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM ContoCorrente WHERE IDContoCorrente = @IDContoCorrente;
END
GO

CREATE PROCEDURE uspUpdContoCorrente
  @IDContoCorrente int, @Codice nvarchar(20), @Descrizione nvarchar(100), @IBAN nvarchar(34),
  @ABI nvarchar(5), @CAB nvarchar(5), @Conto nvarchar(20), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ContoCorrente SET
    Codice = @Codice, Descrizione = @Descrizione, IBAN = @IBAN, ABI = @ABI, CAB = @CAB, Conto = @Conto,
    Nota = @Nota
   WHERE IDContoCorrente = @IDContoCorrente AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ContoCorrente: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM ContoCorrente WHERE IDContoCorrente = @IDContoCorrente;
END
GO

CREATE PROCEDURE uspDelContoCorrente
  @IDContoCorrente int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ContoCorrente WHERE IDContoCorrente = @IDContoCorrente AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ContoCorrente: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- Produttori (producers) -----------------------------------------------------------------------------

CREATE TABLE Produttore (
  IDProduttore int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  PartitaIVA nvarchar(20) NOT NULL DEFAULT (''),
  Indirizzo nvarchar(100) NOT NULL DEFAULT (''),
  Citta nvarchar(50) NOT NULL DEFAULT (''),
  CAP nvarchar(10) NOT NULL DEFAULT (''),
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
  PathImmagine nvarchar(260) NOT NULL DEFAULT (''),
  FLImgToEComm bit NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE PROCEDURE uspInsProduttore
  @Codice nvarchar(20), @Descrizione nvarchar(100), @PartitaIVA nvarchar(20), @Indirizzo nvarchar(100),
  @Citta nvarchar(50), @CAP nvarchar(10), @Referente1_Nominativo nvarchar(100),
  @Referente1_Titolo nvarchar(50), @Referente1_NumTelUff nvarchar(30), @Referente1_NumTelCell nvarchar(30),
  @Referente1_NumTelFax nvarchar(30), @Referente1_IndEMail nvarchar(100),
  @Referente2_Nominativo nvarchar(100), @Referente2_Titolo nvarchar(50),
  @Referente2_NumTelUff nvarchar(30), @Referente2_NumTelCell nvarchar(30),
  @Referente2_NumTelFax nvarchar(30), @Referente2_IndEMail nvarchar(100),
  @Referente3_Nominativo nvarchar(100), @Referente3_Titolo nvarchar(50),
  @Referente3_NumTelUff nvarchar(30), @Referente3_NumTelCell nvarchar(30),
  @Referente3_NumTelFax nvarchar(30), @Referente3_IndEMail nvarchar(100),
  @Referente4_Nominativo nvarchar(100), @Referente4_Titolo nvarchar(50),
  @Referente4_NumTelUff nvarchar(30), @Referente4_NumTelCell nvarchar(30),
  @Referente4_NumTelFax nvarchar(30), @Referente4_IndEMail nvarchar(100),
  @Referente5_Nominativo nvarchar(100), @Referente5_Titolo nvarchar(50),
  @Referente5_NumTelUff nvarchar(30), @Referente5_NumTelCell nvarchar(30),
  @Referente5_NumTelFax nvarchar(30), @Referente5_IndEMail nvarchar(100), @PathImmagine nvarchar(260),
  @FLImgToEComm bit, @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT, @IDProduttore int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Produttore (
    Codice, Descrizione, PartitaIVA, Indirizzo, Citta, CAP, Referente1_Nominativo, Referente1_Titolo,
    Referente1_NumTelUff, Referente1_NumTelCell, Referente1_NumTelFax, Referente1_IndEMail,
    Referente2_Nominativo, Referente2_Titolo, Referente2_NumTelUff, Referente2_NumTelCell,
    Referente2_NumTelFax, Referente2_IndEMail, Referente3_Nominativo, Referente3_Titolo,
    Referente3_NumTelUff, Referente3_NumTelCell, Referente3_NumTelFax, Referente3_IndEMail,
    Referente4_Nominativo, Referente4_Titolo, Referente4_NumTelUff, Referente4_NumTelCell,
    Referente4_NumTelFax, Referente4_IndEMail, Referente5_Nominativo, Referente5_Titolo,
    Referente5_NumTelUff, Referente5_NumTelCell, Referente5_NumTelFax, Referente5_IndEMail, PathImmagine,
    FLImgToEComm, Nota)
  VALUES (
    @Codice, @Descrizione, @PartitaIVA, @Indirizzo, @Citta, @CAP, @Referente1_Nominativo,
    @Referente1_Titolo, @Referente1_NumTelUff, @Referente1_NumTelCell, @Referente1_NumTelFax,
    @Referente1_IndEMail, @Referente2_Nominativo, @Referente2_Titolo, @Referente2_NumTelUff,
    @Referente2_NumTelCell, @Referente2_NumTelFax, @Referente2_IndEMail, @Referente3_Nominativo,
    @Referente3_Titolo, @Referente3_NumTelUff, @Referente3_NumTelCell, @Referente3_NumTelFax,
    @Referente3_IndEMail, @Referente4_Nominativo, @Referente4_Titolo, @Referente4_NumTelUff,
    @Referente4_NumTelCell, @Referente4_NumTelFax, @Referente4_IndEMail, @Referente5_Nominativo,
    @Referente5_Titolo, @Referente5_NumTelUff, @Referente5_NumTelCell, @Referente5_NumTelFax,
    @Referente5_IndEMail, @PathImmagine, @FLImgToEComm, @Nota);
  SET @IDProduttore = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Produttore WHERE IDProduttore = @IDProduttore;
END
GO

CREATE PROCEDURE uspUpdProduttore
  @IDProduttore int, @Codice nvarchar(20), @Descrizione nvarchar(100), @PartitaIVA nvarchar(20),
  @Indirizzo nvarchar(100), @Citta nvarchar(50), @CAP nvarchar(10), @Referente1_Nominativo nvarchar(100),
  @Referente1_Titolo nvarchar(50), @Referente1_NumTelUff nvarchar(30), @Referente1_NumTelCell nvarchar(30),
  @Referente1_NumTelFax nvarchar(30), @Referente1_IndEMail nvarchar(100),
  @Referente2_Nominativo nvarchar(100), @Referente2_Titolo nvarchar(50),
  @Referente2_NumTelUff nvarchar(30), @Referente2_NumTelCell nvarchar(30),
  @Referente2_NumTelFax nvarchar(30), @Referente2_IndEMail nvarchar(100),
  @Referente3_Nominativo nvarchar(100), @Referente3_Titolo nvarchar(50),
  @Referente3_NumTelUff nvarchar(30), @Referente3_NumTelCell nvarchar(30),
  @Referente3_NumTelFax nvarchar(30), @Referente3_IndEMail nvarchar(100),
  @Referente4_Nominativo nvarchar(100), @Referente4_Titolo nvarchar(50),
  @Referente4_NumTelUff nvarchar(30), @Referente4_NumTelCell nvarchar(30),
  @Referente4_NumTelFax nvarchar(30), @Referente4_IndEMail nvarchar(100),
  @Referente5_Nominativo nvarchar(100), @Referente5_Titolo nvarchar(50),
  @Referente5_NumTelUff nvarchar(30), @Referente5_NumTelCell nvarchar(30),
  @Referente5_NumTelFax nvarchar(30), @Referente5_IndEMail nvarchar(100), @PathImmagine nvarchar(260),
  @FLImgToEComm bit, @Nota nvarchar(max), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Produttore SET
    Codice = @Codice, Descrizione = @Descrizione, PartitaIVA = @PartitaIVA, Indirizzo = @Indirizzo,
    Citta = @Citta, CAP = @CAP, Referente1_Nominativo = @Referente1_Nominativo,
    Referente1_Titolo = @Referente1_Titolo, Referente1_NumTelUff = @Referente1_NumTelUff,
    Referente1_NumTelCell = @Referente1_NumTelCell, Referente1_NumTelFax = @Referente1_NumTelFax,
    Referente1_IndEMail = @Referente1_IndEMail, Referente2_Nominativo = @Referente2_Nominativo,
    Referente2_Titolo = @Referente2_Titolo, Referente2_NumTelUff = @Referente2_NumTelUff,
    Referente2_NumTelCell = @Referente2_NumTelCell, Referente2_NumTelFax = @Referente2_NumTelFax,
    Referente2_IndEMail = @Referente2_IndEMail, Referente3_Nominativo = @Referente3_Nominativo,
    Referente3_Titolo = @Referente3_Titolo, Referente3_NumTelUff = @Referente3_NumTelUff,
    Referente3_NumTelCell = @Referente3_NumTelCell, Referente3_NumTelFax = @Referente3_NumTelFax,
    Referente3_IndEMail = @Referente3_IndEMail, Referente4_Nominativo = @Referente4_Nominativo,
    Referente4_Titolo = @Referente4_Titolo, Referente4_NumTelUff = @Referente4_NumTelUff,
    Referente4_NumTelCell = @Referente4_NumTelCell, Referente4_NumTelFax = @Referente4_NumTelFax,
    Referente4_IndEMail = @Referente4_IndEMail, Referente5_Nominativo = @Referente5_Nominativo,
    Referente5_Titolo = @Referente5_Titolo, Referente5_NumTelUff = @Referente5_NumTelUff,
    Referente5_NumTelCell = @Referente5_NumTelCell, Referente5_NumTelFax = @Referente5_NumTelFax,
    Referente5_IndEMail = @Referente5_IndEMail, PathImmagine = @PathImmagine, FLImgToEComm = @FLImgToEComm,
    Nota = @Nota
   WHERE IDProduttore = @IDProduttore AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Produttore: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Produttore WHERE IDProduttore = @IDProduttore;
END
GO

CREATE PROCEDURE uspDelProduttore
  @IDProduttore int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Produttore WHERE IDProduttore = @IDProduttore AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Produttore: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- ClusterPrezzi (price clusters) ---------------------------------------------------------------------

-- FLDefault marks the default cluster; the procedures leave it as it is.
CREATE TABLE ClusterPrezzi (
  IDClusterPrezzi int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  FLDefault bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

CREATE PROCEDURE uspInsClusterPrezzi
  @Codice nvarchar(20), @Descrizione nvarchar(100), @TimeStampCol binary(8) OUTPUT,
  @IDClusterPrezzi int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ClusterPrezzi (
    Codice, Descrizione)
  VALUES (
    @Codice, @Descrizione);
  SET @IDClusterPrezzi = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM ClusterPrezzi WHERE IDClusterPrezzi = @IDClusterPrezzi;
END
GO

CREATE PROCEDURE uspUpdClusterPrezzi
  @IDClusterPrezzi int, @Codice nvarchar(20), @Descrizione nvarchar(100), @OriginalTimeStampCol binary(8),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ClusterPrezzi SET
    Codice = @Codice, Descrizione = @Descrizione
   WHERE IDClusterPrezzi = @IDClusterPrezzi AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClusterPrezzi: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM ClusterPrezzi WHERE IDClusterPrezzi = @IDClusterPrezzi;
END
GO

CREATE PROCEDURE uspDelClusterPrezzi
  @IDClusterPrezzi int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ClusterPrezzi WHERE IDClusterPrezzi = @IDClusterPrezzi AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClusterPrezzi: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- PrioritaOrdini (order priorities) ------------------------------------------------------------------

CREATE TABLE PrioritaOrdini (
  IDPrioritaOrdini int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice int NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  TimeStampCol rowversion NOT NULL
)
GO
