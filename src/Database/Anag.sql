-- Sydadex.Anag schema: the tables, views and stored procedures that the library names, for SQL Server.
-- Batches are separated by GO; tables come first, then views, then procedures. Every table keeps a
-- rowversion TimeStampCol for optimistic concurrency: an insert returns the new ID and row version, an
-- update or a delete matches the original row version and raises an error when the row was changed or
-- deleted in the meantime.


-- Tables ==========================================================================================

-- Agenti ---------------------------------------------------------------------------------------------

CREATE TABLE Agente (
  IDAgente int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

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

-- GruppiArticoli (article groups) -------------------------------------------------------------------

CREATE TABLE GruppoArticoli (
  IDGruppoArt int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  TimeStampCol rowversion NOT NULL
)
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

-- ClientiFatt (customers) ----------------------------------------------------------------------------

-- viewAgente counts these rows by IDAgente. FLEsportato is set by SetExportFlag only.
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

-- PrioritaOrdini (order priorities) ------------------------------------------------------------------

CREATE TABLE PrioritaOrdini (
  IDPrioritaOrdini int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice int NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT (''),
  TimeStampCol rowversion NOT NULL
)
GO

-- AliquoteIVA -----------------------------------------------------------------------------------------

CREATE TABLE AliquotaIVA (
  IDAliquotaIVA int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  Aliquota decimal(5,2) NOT NULL,
  FatturaPA_CodNatura smallint NOT NULL,
  FatturaPA_RifNormativo nvarchar(100) NOT NULL,
  Nota nvarchar(max) NULL,
  FLDefault bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

-- Categorie -------------------------------------------------------------------------------------------

CREATE TABLE Categoria (
  IDCategoria int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  FLTabacchi bit NOT NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- Articles of other parts of the back office: only the columns that Categorie reads.

CREATE TABLE Articolo (
  IDArt int NOT NULL PRIMARY KEY,
  IDCategoria int NOT NULL,
  IDRepartoCassa int NOT NULL,
  CodStato smallint NOT NULL
)
GO

CREATE TABLE Articolo_PuntoVendita_Contatori (
  IDArt int NOT NULL,
  IDPV int NOT NULL,
  QtaGiacenza decimal(18,3) NOT NULL
)
GO

-- Classi ----------------------------------------------------------------------------------------------

CREATE TABLE Classe (
  IDClasse int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDCategoria int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  Nota nvarchar(max) NULL,
  IDRepartoCassa int NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- SottoClassi -----------------------------------------------------------------------------------------

CREATE TABLE SottoClasse (
  IDSottoClasse int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDClasse int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- RepartiCassa ----------------------------------------------------------------------------------------

CREATE TABLE RepartiCassa (
  IDRepartoCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice int NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  AliquotaIVA decimal(5,2) NOT NULL,
  PercMargine decimal(5,2) NOT NULL,
  FLTabacchi bit NOT NULL,
  IDBancoBilancia int NOT NULL,
  CodiceCassa nvarchar(10) NULL,
  FLDefault bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

-- RepartiProd -----------------------------------------------------------------------------------------

CREATE TABLE RepartoProduzione (
  IDRepProd int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- RepartiStatPV ---------------------------------------------------------------------------------------

CREATE TABLE RepartoStatPV (
  IDRepStatPV bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDRepStatSede int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- RepartiStatSede -------------------------------------------------------------------------------------

CREATE TABLE RepartoStatSede (
  IDRepStatSede int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- HoReCaReparti ---------------------------------------------------------------------------------------

CREATE TABLE HoReCa_Reparto (
  IDHoReCaReparto int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDRepartoCassa int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  FLLotterie bit NOT NULL,
  FLBanco bit NOT NULL,
  FLTavoli bit NOT NULL,
  FLProfiloTerm1 bit NOT NULL,
  FLProfiloTerm2 bit NOT NULL,
  FLProfiloTerm3 bit NOT NULL,
  IDAliquotaIVAVendita int NOT NULL,
  IDAliquotaIVAMescita int NOT NULL,
  TastoCodDimensione smallint NOT NULL,
  TastoColoreSfondo int NOT NULL,
  TastoColoreCarattere int NOT NULL,
  TastoFontFLPredefinito bit NOT NULL,
  TastoFontSize tinyint NOT NULL,
  TastoFontName nvarchar(50) NOT NULL,
  TastoFontFLGrassetto bit NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- HoReCaCentriPrep ------------------------------------------------------------------------------------

CREATE TABLE HoReCa_CentroPreparazione (
  IDHoReCaCentroPrep int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- BanchiBilancia --------------------------------------------------------------------------------------

CREATE TABLE BancoBilancia (
  IDBancoBilancia int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Numero tinyint NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  PrefissoEANSingleTicket nvarchar(20) NOT NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- LayoutEtichette -------------------------------------------------------------------------------------

CREATE TABLE Etichetta_Layout (
  IDLayoutEtichetta int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  CodTipo int NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  FileLayout nvarchar(260) NOT NULL,
  FLDefault bit NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- UnitaMisura (read only: no procedures) --------------------------------------------------------------

CREATE TABLE UnitaMisura (
  IDUnitaMisura int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  Sigla nvarchar(10) NOT NULL,
  SiglaUMRif nvarchar(10) NOT NULL,
  CoefConvUMRif decimal(18,6) NOT NULL,
  FLImballo bit NOT NULL,
  FLUMVendCorpo bit NOT NULL,
  FLUMVendPeso bit NOT NULL,
  FLUMVendLun bit NOT NULL,
  FLUMVendVol bit NOT NULL,
  FLDefault bit NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- Provenienze -----------------------------------------------------------------------------------------

CREATE TABLE Provenienza (
  IDProvenienza int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- Composizioni ----------------------------------------------------------------------------------------

CREATE TABLE Composizione (
  IDComposizione int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- CircuitiCashless (inherited calls only) -------------------------------------------------------------

CREATE TABLE CircuitoCashless (
  IDCircuitoCashless int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- RegsCassa -------------------------------------------------------------------------------------------

CREATE TABLE RegistratoreCassa (
  IDRegCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  CodModelloPrinter int NOT NULL DEFAULT (1),
  CodSottoModelloPrinter smallint NOT NULL DEFAULT (-1),
  FP_DeviceName nvarchar(100) NULL,
  FP_ComPort nvarchar(20) NOT NULL DEFAULT (''),
  FP_BaudRate int NOT NULL DEFAULT (0),
  FP_DataBits tinyint NOT NULL DEFAULT (0),
  FP_Parity tinyint NOT NULL DEFAULT (0),
  FP_StopBits tinyint NOT NULL DEFAULT (0),
  FP_NumTransOnStart bit NOT NULL DEFAULT (0),
  TPTouch_RemoteCmdAddress nvarchar(100) NOT NULL DEFAULT (''),
  TPTouch_RemoteCmdPort int NOT NULL DEFAULT (0),
  TPTouch_PathCartellaDati nvarchar(255) NOT NULL DEFAULT (''),
  TimeStampCol rowversion NOT NULL
)
GO

-- OperatoriRegCassa -----------------------------------------------------------------------------------

CREATE TABLE RegistratoreCassa_Operatore (
  IDOperatoreRegCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  FLAbilitato bit NOT NULL DEFAULT (1),
  Codice nvarchar(10) NOT NULL,
  Password nvarchar(100) NULL,
  Descrizione nvarchar(100) NOT NULL,
  CodAbilitazioni bigint NOT NULL DEFAULT (0),
  CodRapporti bigint NOT NULL DEFAULT (0),
  PrelievoMax decimal(18,2) NOT NULL DEFAULT (0),
  PrelievoMin decimal(18,2) NOT NULL DEFAULT (0),
  VersamentoMax decimal(18,2) NOT NULL DEFAULT (0),
  VersamentoMin decimal(18,2) NOT NULL DEFAULT (0),
  ResoMax decimal(18,2) NOT NULL DEFAULT (0),
  ResoMin decimal(18,2) NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- TendersRegCassa (the table is its own view) -----------------------------------------------------------

CREATE TABLE RegistratoreCassa_Tender (
  IDTenderRegCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL DEFAULT (''),
  Descrizione nvarchar(100) NOT NULL,
  FLContanti bit NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- RegsCassaEOD ---------------------------------------------------------------------------------------

CREATE TABLE RegistratoreCassa_EOD (
  IDRegCassaEOD bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDRegCassa int NOT NULL,
  NumChiusura int NOT NULL,
  Data datetime NOT NULL,
  Corrispettivo decimal(18,2) NOT NULL DEFAULT (0),
  Progressivo decimal(18,2) NOT NULL DEFAULT (0),
  ValAnnulli decimal(18,2) NOT NULL DEFAULT (0),
  ValResi decimal(18,2) NOT NULL DEFAULT (0),
  ValSconti decimal(18,2) NOT NULL DEFAULT (0),
  NumTransAbortite smallint NOT NULL DEFAULT (0),
  ValTransAbortite decimal(18,2) NOT NULL DEFAULT (0),
  CodStatoTrasm smallint NOT NULL DEFAULT (0),
  IDTrasm bigint NOT NULL DEFAULT (-1),
  FLEsportato bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

-- RegCassaRiepiloghiIVA ------------------------------------------------------------------------------

CREATE TABLE RegistratoreCassa_RiepilogoIVA (
  IDRegCassaRiepilogoIVA bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDRegCassaEOD bigint NOT NULL,
  Aliquota decimal(5,2) NOT NULL,
  Imponibile decimal(18,2) NOT NULL DEFAULT (0),
  Imposta decimal(18,2) NOT NULL DEFAULT (0),
  Totale decimal(18,2) NOT NULL DEFAULT (0),
  FLEsportato bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

-- EDrawers -------------------------------------------------------------------------------------------

CREATE TABLE EDrawer (
  IDEDrawer int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  CodTipo smallint NOT NULL DEFAULT (0),
  Codice int NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  FLCashboxMonete bit NOT NULL DEFAULT (0),
  FLCashboxBanconote bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

-- InfoCtrlIncassi ------------------------------------------------------------------------------------

CREATE TABLE InfoCtrlIncasso (
  IDInfoCtrlIncasso bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDRegCassa int NOT NULL,
  Data datetime NOT NULL,
  Corrispettivo decimal(18,2) NOT NULL DEFAULT (0),
  SaldoCassaIniziale decimal(18,2) NOT NULL DEFAULT (0),
  VersamentiBanca decimal(18,2) NOT NULL DEFAULT (0),
  UsciteCassa decimal(18,2) NOT NULL DEFAULT (0),
  FLInfoVerificate bit NOT NULL DEFAULT (0),
  LogModifiche nvarchar(max) NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- InfoCtrlIncassi_AliquoteIVA (keyed by IDInfoCtrlIncasso and Aliquota) ------------------------------

CREATE TABLE InfoCtrlIncasso_AliquotaIVA (
  IDInfoCtrlIncasso bigint NOT NULL,
  Aliquota decimal(5,2) NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- InfoCtrlIncassi_CircuitiCashless (names spelled as the library writes them) -------------------------

CREATE TABLE InfoCtrlIncasso_CricuitoCashless (
  IDInfoCtrlIncasso bigint NOT NULL,
  IDCircuitoCassless int NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- InfoCtrlIncassi_AliquotaIVAFattScontrino: the class reads only the view (keyed by IDInfoCtrlIncasso
-- and Aliquota); the view shows the VAT amounts of receipts invoiced during a takings check.

CREATE TABLE InfoCtrlIncasso_AliquotaIVAFattScontrino (
  IDInfoCtrlIncasso bigint NOT NULL,
  Aliquota decimal(5,2) NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT (0)
)
GO

-- PuntoVenditaCalendario ----------------------------------------------------------------------------

CREATE TABLE PuntoVendita_Calendario (
  IDPV int NOT NULL,
  Data datetime NOT NULL,
  FLGiornoChiusura bit NOT NULL DEFAULT (0),
  FLDCImportato bit NOT NULL DEFAULT (0)
)
GO

-- MagazziniProd --------------------------------------------------------------------------------------

CREATE TABLE MagazzinoProduzione (
  IDMagProd int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- OperatoriProd --------------------------------------------------------------------------------------

CREATE TABLE OperatoreProduzione (
  IDOperatoreProd int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  CostoOrario decimal(18,4) NOT NULL DEFAULT (0),
  FLAttivo bit NOT NULL DEFAULT (1),
  TimeStampCol rowversion NOT NULL
)
GO

-- ComponentiDiBa -------------------------------------------------------------------------------------

CREATE TABLE ComponenteDistintaBase (
  IDCompDistintaBase int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodTipo smallint NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  CodTipoUtilizzo smallint NOT NULL,
  PercScarto decimal(9,4) NOT NULL DEFAULT (0),
  FLUtilizzato bit NOT NULL DEFAULT (0),
  TimeStampCol rowversion NOT NULL
)
GO

-- AssortimentoComponentiMagProd: the components assigned to a production warehouse, and their inventory
-- differences (one per component, warehouse, unit and date) --------------------------------------------

CREATE TABLE AssortimentoCompMagProd (
  IDAssortimentoCompMagProd int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDMagProd int NOT NULL,
  IDCompDistintaBase int NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE CompMagProdDiffInv (
  IDCompMagProdDiffInv int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDCompDistintaBase int NOT NULL,
  IDMagProd int NOT NULL,
  IDUnitaMisura int NOT NULL,
  Data datetime NOT NULL,
  QtaDiffInv decimal(18,4) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- ImpExcelAnagInfo: the fields that an import of each kind (CodTipo = ImpExcelAnagInfo.TipoAnag) can fill --

CREATE TABLE ImpExcelAnagInfo (
  IDImpExcelAnagInfo int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodTipo smallint NOT NULL,
  CodInfoAnagExcel nvarchar(50) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- ImpExcelTestate ------------------------------------------------------------------------------------
-- Its view joins ClusterPrezzi, Fornitore, RepartiCassa,
-- Categoria, Classe, UnitaMisura, AliquotaIVA. An unset ID is -1 and finds no row.

CREATE TABLE ImpExcelTestata (
  IDImpExcelTestata int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodTipo smallint NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  FullFileName nvarchar(260) NOT NULL DEFAULT (''),
  FLRigaTestata bit NOT NULL DEFAULT (0),
  OffSetRighe smallint NOT NULL DEFAULT (0),
  NomeFoglio nvarchar(100) NOT NULL DEFAULT (''),
  IDClusterPrezzi int NOT NULL DEFAULT (-1),
  IDFornitore int NOT NULL DEFAULT (-1),
  IDReparto int NOT NULL DEFAULT (-1),
  IDCategoria int NOT NULL DEFAULT (-1),
  IDClasse int NOT NULL DEFAULT (-1),
  IDAliquotaIVA int NOT NULL DEFAULT (-1),
  IDUnitaMisuraAcq int NOT NULL DEFAULT (-1),
  FLSelFile bit NOT NULL DEFAULT (0),
  FLAzzeraOrdinabilita bit NOT NULL DEFAULT (0),
  FLChiediDateValidita bit NOT NULL DEFAULT (0),
  FLImportaDescArtForn bit NOT NULL DEFAULT (0),
  FLUsaPrimoFoglio bit NOT NULL DEFAULT (0),
  FLUsaDescrArtForn bit NOT NULL DEFAULT (0),
  FLUsaUnitaMisuraConf bit NOT NULL DEFAULT (0),
  FLUsaUnitaMisuraAcq bit NOT NULL DEFAULT (0),
  FLUsaAlberoMerceologico bit NOT NULL DEFAULT (0),
  FLUsaPrezzoVendConsigliato bit NOT NULL DEFAULT (0),
  FLSpostaCodiciCassa bit NOT NULL DEFAULT (0),
  FLSpostaCodiciArtForn bit NOT NULL DEFAULT (0),
  DecArrotondamento tinyint NOT NULL DEFAULT (3),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- ImpExcelMapColonne: the spreadsheet column of each field of an import header ---------------------------

CREATE TABLE ImpExcelMapColonna (
  IDImpExcelMapColonna int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDImpExcelTestata int NOT NULL,
  CodColonna nvarchar(10) NOT NULL,
  NomeColonna nvarchar(100) NOT NULL DEFAULT (''),
  NumColonna smallint NOT NULL DEFAULT (0),
  CodInfoAnagExcel nvarchar(50) NOT NULL DEFAULT (''),
  TimeStampCol rowversion NOT NULL
)
GO

-- LocStrings: the texts of each language (CodLingua = Enumerati.Lingua); Codice is bigint because the
-- class looks a text up by an Int64 key --------------------------------------------------------------

CREATE TABLE LocStrings (
  IDLocString int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodLingua smallint NOT NULL,
  Codice bigint NOT NULL,
  Testo nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- InfoComuni: the descriptions of the coded values of each kind (CodTipo), per language ---------------

CREATE TABLE InfoComuni (
  IDInfoComuni int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodLingua smallint NOT NULL,
  CodTipo smallint NOT NULL,
  Codice smallint NOT NULL,
  Descrizione nvarchar(200) NULL,
  TimeStampCol rowversion NOT NULL
)
GO


-- Views ===========================================================================================

CREATE VIEW viewAgente AS
SELECT A.IDAgente, A.Codice, A.Descrizione, A.Nota, A.TimeStampCol,
       (SELECT COUNT(*) FROM ClienteFatturazione C WHERE C.IDAgente = A.IDAgente) AS NumCliFatt
  FROM Agente A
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

CREATE VIEW viewClienteFatturazione_Destinazioni AS
SELECT D.IDClienteFattDest, D.IDClienteFatt, D.Codice, D.Descrizione, D.Citta, D.CAP, D.SiglaProv,
       D.Indirizzo, D.IDNazione, D.Telefono, D.IndirizzoEmail, D.RagioneSociale, D.PortaleB2B_Password,
       D.IDPV, D.InfoExport, D.Nota, D.TimeStampCol,
       CONCAT(D.Indirizzo, ' - ', D.CAP, ' ', D.Citta, ' (', D.SiglaProv, ')') AS IndirizzoCompleto
  FROM ClienteFatturazione_Destinazioni D
GO

CREATE VIEW viewCategoria AS
SELECT T.IDCategoria, T.Codice, T.Descrizione, T.FLTabacchi, T.Nota, T.TimeStampCol
  FROM Categoria T
GO

CREATE VIEW viewArticolo_PuntoVendita_Contatori AS
SELECT C.IDArt, C.IDPV, C.QtaGiacenza
  FROM Articolo_PuntoVendita_Contatori C
GO

CREATE VIEW viewClasse AS
SELECT T.IDClasse, T.IDCategoria, T.Codice, T.Descrizione, T.Nota, T.IDRepartoCassa, T.TimeStampCol
  FROM Classe T
GO

CREATE VIEW viewSottoClasse AS
SELECT T.IDSottoClasse, T.IDClasse, T.Codice, T.Descrizione, T.Nota, T.TimeStampCol
  FROM SottoClasse T
GO

CREATE VIEW viewRepartiCassa AS
SELECT T.IDRepartoCassa, T.Codice, T.Descrizione, T.AliquotaIVA, T.PercMargine, T.FLTabacchi,
       T.IDBancoBilancia, T.CodiceCassa, T.FLDefault, T.TimeStampCol
  FROM RepartiCassa T
GO

CREATE VIEW viewRepartoProduzione AS
SELECT T.IDRepProd, T.IDPV, T.Codice, T.Descrizione, T.TimeStampCol
  FROM RepartoProduzione T
GO

CREATE VIEW viewRepartoStatSede AS
SELECT T.IDRepStatSede, T.Codice, T.Descrizione, T.TimeStampCol
  FROM RepartoStatSede T
GO

CREATE VIEW viewHoReCa_Reparto AS
SELECT R.IDHoReCaReparto, R.IDPV, R.IDRepartoCassa, R.Codice, R.Descrizione, R.FLLotterie, R.FLBanco,
       R.FLTavoli, R.FLProfiloTerm1, R.FLProfiloTerm2, R.FLProfiloTerm3, R.IDAliquotaIVAVendita,
       R.IDAliquotaIVAMescita, R.TastoCodDimensione, R.TastoColoreSfondo, R.TastoColoreCarattere,
       R.TastoFontFLPredefinito, R.TastoFontSize, R.TastoFontName, R.TastoFontFLGrassetto, R.TimeStampCol
  FROM HoReCa_Reparto R
GO

CREATE VIEW viewHoReCa_CentroPreparazione AS
SELECT C.IDHoReCaCentroPrep, C.IDPV, C.Codice, C.Descrizione, C.TimeStampCol
  FROM HoReCa_CentroPreparazione C
GO

CREATE VIEW viewEtichetta_Layout AS
SELECT L.IDLayoutEtichetta, L.Codice, L.CodTipo, L.Descrizione, L.FileLayout, L.FLDefault, L.TimeStampCol
  FROM Etichetta_Layout L
GO

CREATE VIEW viewRegistratoreCassa AS
SELECT R.IDRegCassa, R.IDPV, R.Codice, R.Descrizione, R.CodModelloPrinter, R.CodSottoModelloPrinter,
       R.FP_DeviceName, R.FP_ComPort, R.FP_BaudRate, R.FP_DataBits, R.FP_Parity, R.FP_StopBits, R.FP_NumTransOnStart,
       R.TPTouch_RemoteCmdAddress, R.TPTouch_RemoteCmdPort, R.TPTouch_PathCartellaDati, R.TimeStampCol,
       ISNULL(P.IDClusterPrezzi, -1) AS IDClusterPrezzi
  FROM RegistratoreCassa R
  LEFT JOIN PuntoVendita P ON P.IDPV = R.IDPV
GO

CREATE VIEW viewRegistratoreCassa_Operatore AS
SELECT O.IDOperatoreRegCassa, O.IDPV, O.FLAbilitato, O.Codice, O.Password, O.Descrizione, O.CodAbilitazioni, O.CodRapporti,
       O.PrelievoMax, O.PrelievoMin, O.VersamentoMax, O.VersamentoMin, O.ResoMax, O.ResoMin, O.Nota, O.TimeStampCol
  FROM RegistratoreCassa_Operatore O
GO

CREATE VIEW viewRegistratoreCassa_EOD AS
SELECT E.IDRegCassaEOD, E.IDRegCassa, E.NumChiusura, E.Data, E.Corrispettivo, E.Progressivo,
       E.ValAnnulli, E.ValResi, E.ValSconti, E.NumTransAbortite, E.ValTransAbortite,
       E.CodStatoTrasm, E.IDTrasm, E.FLEsportato, E.TimeStampCol
  FROM RegistratoreCassa_EOD E
GO

CREATE VIEW viewRegistratoreCassa_RiepilogoIVA AS
SELECT R.IDRegCassaRiepilogoIVA, R.IDRegCassaEOD, R.Aliquota, R.Imponibile, R.Imposta, R.Totale, R.FLEsportato, R.TimeStampCol
  FROM RegistratoreCassa_RiepilogoIVA R
GO

CREATE VIEW viewEDrawer AS
SELECT D.IDEDrawer, D.IDPV, D.CodTipo, D.Codice, D.Descrizione, D.FLCashboxMonete, D.FLCashboxBanconote, D.TimeStampCol
  FROM EDrawer D
GO

CREATE VIEW viewInfoCtrlIncasso AS
SELECT I.IDInfoCtrlIncasso, I.IDPV, I.IDRegCassa, I.Data, I.Corrispettivo, I.SaldoCassaIniziale, I.VersamentiBanca,
       I.UsciteCassa, I.FLInfoVerificate, I.LogModifiche, I.Nota, I.TimeStampCol
  FROM InfoCtrlIncasso I
GO

CREATE VIEW viewInfoCtrlIncasso_AliquotaIVA AS
SELECT A.IDInfoCtrlIncasso, A.Aliquota, A.Importo, A.Nota, A.TimeStampCol
  FROM InfoCtrlIncasso_AliquotaIVA A
GO

CREATE VIEW viewInfoCtrlIncasso_CricuitoCashless AS
SELECT I.IDInfoCtrlIncasso, I.IDCircuitoCassless, I.Importo, I.Nota, I.TimeStampCol,
       C.Descrizione AS DescrCircuitoCashless
  FROM InfoCtrlIncasso_CricuitoCashless I
  LEFT JOIN CircuitoCashless C ON C.IDCircuitoCashless = I.IDCircuitoCassless
GO

CREATE VIEW viewInfoCtrlIncasso_AliquotaIVAFattScontrino AS
SELECT F.IDInfoCtrlIncasso, F.Aliquota, F.Importo
  FROM InfoCtrlIncasso_AliquotaIVAFattScontrino F
GO

CREATE VIEW viewMagazzinoProduzione AS
SELECT M.IDMagProd, M.IDPV, M.Codice, M.Descrizione, M.TimeStampCol
  FROM MagazzinoProduzione M
GO

CREATE VIEW viewOperatoreProduzione AS
SELECT O.IDOperatoreProd, O.IDPV, O.Codice, O.Descrizione, O.CostoOrario, O.FLAttivo, O.TimeStampCol
  FROM OperatoreProduzione O
GO

CREATE VIEW viewComponenteDistintaBase AS
SELECT C.IDCompDistintaBase, C.CodTipo, C.Codice, C.Descrizione, C.CodTipoUtilizzo, C.PercScarto,
       C.FLUtilizzato, C.TimeStampCol, N'' AS DescrTipo
  FROM ComponenteDistintaBase C
GO

CREATE VIEW viewImpExcelTestata AS
SELECT T.IDImpExcelTestata, T.CodTipo, T.Descrizione, T.FullFileName, T.FLRigaTestata, T.OffSetRighe,
       T.NomeFoglio, T.IDClusterPrezzi, T.IDFornitore, T.IDReparto, T.IDCategoria, T.IDClasse,
       T.IDAliquotaIVA, T.IDUnitaMisuraAcq, T.FLSelFile, T.FLAzzeraOrdinabilita, T.FLChiediDateValidita,
       T.FLImportaDescArtForn, T.FLUsaPrimoFoglio, T.FLUsaDescrArtForn, T.FLUsaUnitaMisuraConf,
       T.FLUsaUnitaMisuraAcq, T.FLUsaAlberoMerceologico, T.FLUsaPrezzoVendConsigliato,
       T.FLSpostaCodiciCassa, T.FLSpostaCodiciArtForn, T.DecArrotondamento, T.Nota, T.TimeStampCol,
       CP.Codice AS CodClusterPrezzi, F.Codice AS CodForn, R.Codice AS CodRepCassa,
       CA.Codice AS CodCategoria, CL.Codice AS CodClasse, UM.Sigla AS SiglaUMAcq,
       ISNULL(AI.Aliquota, -1) AS AliquotaIVA
  FROM ImpExcelTestata T
  LEFT JOIN ClusterPrezzi CP ON CP.IDClusterPrezzi = T.IDClusterPrezzi
  LEFT JOIN Fornitore F ON F.IDFornitore = T.IDFornitore
  LEFT JOIN RepartiCassa R ON R.IDRepartoCassa = T.IDReparto
  LEFT JOIN Categoria CA ON CA.IDCategoria = T.IDCategoria
  LEFT JOIN Classe CL ON CL.IDClasse = T.IDClasse
  LEFT JOIN UnitaMisura UM ON UM.IDUnitaMisura = T.IDUnitaMisuraAcq
  LEFT JOIN AliquotaIVA AI ON AI.IDAliquotaIVA = T.IDAliquotaIVA
GO


-- Stored procedures ===============================================================================

CREATE PROCEDURE uspInsAgente
  @Codice nvarchar(20), @Descrizione nvarchar(100), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDAgente int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Agente (Codice, Descrizione, Nota) VALUES (@Codice, @Descrizione, @Nota);
  SET @IDAgente = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Agente WHERE IDAgente = @IDAgente;
END
GO

CREATE PROCEDURE uspUpdAgente
  @IDAgente int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Agente SET Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota
   WHERE IDAgente = @IDAgente AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Agente: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Agente WHERE IDAgente = @IDAgente;
END
GO

CREATE PROCEDURE uspDelAgente
  @IDAgente int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Agente WHERE IDAgente = @IDAgente AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Agente: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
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

CREATE PROCEDURE uspInsAliquotaIVA
  @Codice nvarchar(20), @Descrizione nvarchar(100), @Aliquota decimal(5,2), @FatturaPA_CodNatura smallint,
  @FatturaPA_RifNormativo nvarchar(100), @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT,
  @IDAliquotaIVA int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO AliquotaIVA (Codice, Descrizione, Aliquota, FatturaPA_CodNatura, FatturaPA_RifNormativo, Nota)
  VALUES (@Codice, @Descrizione, @Aliquota, @FatturaPA_CodNatura, @FatturaPA_RifNormativo, @Nota);
  SET @IDAliquotaIVA = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM AliquotaIVA WHERE IDAliquotaIVA = @IDAliquotaIVA;
END
GO

CREATE PROCEDURE uspUpdAliquotaIVA
  @IDAliquotaIVA int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Aliquota decimal(5,2),
  @FatturaPA_CodNatura smallint, @FatturaPA_RifNormativo nvarchar(100), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE AliquotaIVA SET Codice = @Codice, Descrizione = @Descrizione, Aliquota = @Aliquota,
    FatturaPA_CodNatura = @FatturaPA_CodNatura, FatturaPA_RifNormativo = @FatturaPA_RifNormativo, Nota = @Nota
   WHERE IDAliquotaIVA = @IDAliquotaIVA AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('AliquotaIVA: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM AliquotaIVA WHERE IDAliquotaIVA = @IDAliquotaIVA;
END
GO

CREATE PROCEDURE uspDelAliquotaIVA
  @IDAliquotaIVA int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM AliquotaIVA WHERE IDAliquotaIVA = @IDAliquotaIVA AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('AliquotaIVA: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsCategoria
  @Codice nvarchar(20), @Descrizione nvarchar(100), @FLTabacchi bit, @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDCategoria int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Categoria (Codice, Descrizione, FLTabacchi, Nota)
  VALUES (@Codice, @Descrizione, @FLTabacchi, @Nota);
  SET @IDCategoria = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Categoria WHERE IDCategoria = @IDCategoria;
END
GO

CREATE PROCEDURE uspUpdCategoria
  @IDCategoria int, @Codice nvarchar(20), @Descrizione nvarchar(100), @FLTabacchi bit, @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Categoria SET Codice = @Codice, Descrizione = @Descrizione, FLTabacchi = @FLTabacchi, Nota = @Nota
   WHERE IDCategoria = @IDCategoria AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Categoria: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Categoria WHERE IDCategoria = @IDCategoria;
END
GO

CREATE PROCEDURE uspDelCategoria
  @IDCategoria int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Categoria WHERE IDCategoria = @IDCategoria AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Categoria: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsClasse
  @IDCategoria int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Nota nvarchar(max),
  @IDRepartoCassa int, @TimeStampCol binary(8) OUTPUT, @IDClasse int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Classe (IDCategoria, Codice, Descrizione, Nota, IDRepartoCassa)
  VALUES (@IDCategoria, @Codice, @Descrizione, @Nota, @IDRepartoCassa);
  SET @IDClasse = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Classe WHERE IDClasse = @IDClasse;
END
GO

CREATE PROCEDURE uspUpdClasse
  @IDClasse int, @IDCategoria int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Nota nvarchar(max),
  @IDRepartoCassa int, @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Classe SET IDCategoria = @IDCategoria, Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota,
    IDRepartoCassa = @IDRepartoCassa
   WHERE IDClasse = @IDClasse AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Classe: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Classe WHERE IDClasse = @IDClasse;
END
GO

CREATE PROCEDURE uspDelClasse
  @IDClasse int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Classe WHERE IDClasse = @IDClasse AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Classe: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsSottoClasse
  @IDClasse int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDSottoClasse int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO SottoClasse (IDClasse, Codice, Descrizione, Nota)
  VALUES (@IDClasse, @Codice, @Descrizione, @Nota);
  SET @IDSottoClasse = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM SottoClasse WHERE IDSottoClasse = @IDSottoClasse;
END
GO

CREATE PROCEDURE uspUpdSottoClasse
  @IDSottoClasse int, @IDClasse int, @Codice nvarchar(20), @Descrizione nvarchar(100), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE SottoClasse SET IDClasse = @IDClasse, Codice = @Codice, Descrizione = @Descrizione, Nota = @Nota
   WHERE IDSottoClasse = @IDSottoClasse AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('SottoClasse: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM SottoClasse WHERE IDSottoClasse = @IDSottoClasse;
END
GO

CREATE PROCEDURE uspDelSottoClasse
  @IDSottoClasse int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM SottoClasse WHERE IDSottoClasse = @IDSottoClasse AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('SottoClasse: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRepartoCassa
  @Codice int, @Descrizione nvarchar(100), @AliquotaIVA decimal(5,2), @PercMargine decimal(5,2),
  @FLTabacchi bit, @IDBancoBilancia int, @TimeStampCol binary(8) OUTPUT, @IDRepartoCassa int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RepartiCassa (Codice, Descrizione, AliquotaIVA, PercMargine, FLTabacchi, IDBancoBilancia)
  VALUES (@Codice, @Descrizione, @AliquotaIVA, @PercMargine, @FLTabacchi, @IDBancoBilancia);
  SET @IDRepartoCassa = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RepartiCassa WHERE IDRepartoCassa = @IDRepartoCassa;
END
GO

CREATE PROCEDURE uspUpdRepartoCassa
  @IDRepartoCassa int, @Codice int, @Descrizione nvarchar(100), @AliquotaIVA decimal(5,2),
  @PercMargine decimal(5,2), @FLTabacchi bit, @IDBancoBilancia int, @OriginalTimeStampCol binary(8),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RepartiCassa SET Codice = @Codice, Descrizione = @Descrizione, AliquotaIVA = @AliquotaIVA,
    PercMargine = @PercMargine, FLTabacchi = @FLTabacchi, IDBancoBilancia = @IDBancoBilancia
   WHERE IDRepartoCassa = @IDRepartoCassa AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartiCassa: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RepartiCassa WHERE IDRepartoCassa = @IDRepartoCassa;
END
GO

CREATE PROCEDURE uspDelRepartoCassa
  @IDRepartoCassa int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RepartiCassa WHERE IDRepartoCassa = @IDRepartoCassa AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartiCassa: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRepProd
  @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100), @TimeStampCol binary(8) OUTPUT,
  @IDRepProd int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RepartoProduzione (IDPV, Codice, Descrizione)
  VALUES (@IDPV, @Codice, @Descrizione);
  SET @IDRepProd = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RepartoProduzione WHERE IDRepProd = @IDRepProd;
END
GO

CREATE PROCEDURE uspUpdRepProd
  @IDRepProd int, @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RepartoProduzione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione
   WHERE IDRepProd = @IDRepProd AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartoProduzione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RepartoProduzione WHERE IDRepProd = @IDRepProd;
END
GO

CREATE PROCEDURE uspDelRepProd
  @IDRepProd int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RepartoProduzione WHERE IDRepProd = @IDRepProd AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartoProduzione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRepStatPV
  @IDPV int, @IDRepStatSede int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @TimeStampCol binary(8) OUTPUT, @IDRepStatPV bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RepartoStatPV (IDPV, IDRepStatSede, Codice, Descrizione)
  VALUES (@IDPV, @IDRepStatSede, @Codice, @Descrizione);
  SET @IDRepStatPV = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RepartoStatPV WHERE IDRepStatPV = @IDRepStatPV;
END
GO

CREATE PROCEDURE uspUpdRepStatPV
  @IDRepStatPV bigint, @IDPV int, @IDRepStatSede int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RepartoStatPV SET IDPV = @IDPV, IDRepStatSede = @IDRepStatSede, Codice = @Codice,
    Descrizione = @Descrizione
   WHERE IDRepStatPV = @IDRepStatPV AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartoStatPV: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RepartoStatPV WHERE IDRepStatPV = @IDRepStatPV;
END
GO

CREATE PROCEDURE uspDelRepStatPV
  @IDRepStatPV bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RepartoStatPV WHERE IDRepStatPV = @IDRepStatPV AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartoStatPV: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRepStatSede
  @Codice nvarchar(20), @Descrizione nvarchar(100), @TimeStampCol binary(8) OUTPUT, @IDRepStatSede int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RepartoStatSede (Codice, Descrizione)
  VALUES (@Codice, @Descrizione);
  SET @IDRepStatSede = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RepartoStatSede WHERE IDRepStatSede = @IDRepStatSede;
END
GO

CREATE PROCEDURE uspUpdRepStatSede
  @IDRepStatSede int, @Codice nvarchar(20), @Descrizione nvarchar(100), @OriginalTimeStampCol binary(8),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RepartoStatSede SET Codice = @Codice, Descrizione = @Descrizione
   WHERE IDRepStatSede = @IDRepStatSede AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartoStatSede: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RepartoStatSede WHERE IDRepStatSede = @IDRepStatSede;
END
GO

CREATE PROCEDURE uspDelRepStatSede
  @IDRepStatSede int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RepartoStatSede WHERE IDRepStatSede = @IDRepStatSede AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RepartoStatSede: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsHoReCaReparto
  @IDPV int, @IDRepartoCassa int, @Codice nvarchar(20), @Descrizione nvarchar(100), @FLLotterie bit,
  @FLBanco bit, @FLTavoli bit, @FLProfiloTerm1 bit, @FLProfiloTerm2 bit, @FLProfiloTerm3 bit,
  @IDAliquotaIVAVendita int, @IDAliquotaIVAMescita int, @TastoCodDimensione smallint, @TastoColoreSfondo int,
  @TastoColoreCarattere int, @TastoFontFLPredefinito bit, @TastoFontSize tinyint,
  @TastoFontName nvarchar(50), @TastoFontFLGrassetto bit,
  @TimeStampCol binary(8) OUTPUT, @IDHoReCaReparto int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO HoReCa_Reparto (IDPV, IDRepartoCassa, Codice, Descrizione, FLLotterie, FLBanco, FLTavoli, FLProfiloTerm1, FLProfiloTerm2,
    FLProfiloTerm3, IDAliquotaIVAVendita, IDAliquotaIVAMescita, TastoCodDimensione, TastoColoreSfondo,
    TastoColoreCarattere, TastoFontFLPredefinito, TastoFontSize, TastoFontName, TastoFontFLGrassetto)
  VALUES (@IDPV, @IDRepartoCassa, @Codice, @Descrizione, @FLLotterie, @FLBanco, @FLTavoli, @FLProfiloTerm1,
    @FLProfiloTerm2, @FLProfiloTerm3, @IDAliquotaIVAVendita, @IDAliquotaIVAMescita, @TastoCodDimensione,
    @TastoColoreSfondo, @TastoColoreCarattere, @TastoFontFLPredefinito, @TastoFontSize, @TastoFontName,
    @TastoFontFLGrassetto);
  SET @IDHoReCaReparto = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM HoReCa_Reparto WHERE IDHoReCaReparto = @IDHoReCaReparto;
END
GO

CREATE PROCEDURE uspUpdHoReCaReparto
  @IDHoReCaReparto int, @IDPV int, @IDRepartoCassa int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @FLLotterie bit, @FLBanco bit, @FLTavoli bit, @FLProfiloTerm1 bit, @FLProfiloTerm2 bit,
  @FLProfiloTerm3 bit, @IDAliquotaIVAVendita int, @IDAliquotaIVAMescita int, @TastoCodDimensione smallint,
  @TastoColoreSfondo int, @TastoColoreCarattere int, @TastoFontFLPredefinito bit, @TastoFontSize tinyint,
  @TastoFontName nvarchar(50), @TastoFontFLGrassetto bit,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE HoReCa_Reparto SET IDPV = @IDPV, IDRepartoCassa = @IDRepartoCassa, Codice = @Codice, Descrizione = @Descrizione,
    FLLotterie = @FLLotterie, FLBanco = @FLBanco, FLTavoli = @FLTavoli, FLProfiloTerm1 = @FLProfiloTerm1,
    FLProfiloTerm2 = @FLProfiloTerm2, FLProfiloTerm3 = @FLProfiloTerm3,
    IDAliquotaIVAVendita = @IDAliquotaIVAVendita, IDAliquotaIVAMescita = @IDAliquotaIVAMescita,
    TastoCodDimensione = @TastoCodDimensione, TastoColoreSfondo = @TastoColoreSfondo,
    TastoColoreCarattere = @TastoColoreCarattere, TastoFontFLPredefinito = @TastoFontFLPredefinito,
    TastoFontSize = @TastoFontSize, TastoFontName = @TastoFontName,
    TastoFontFLGrassetto = @TastoFontFLGrassetto
   WHERE IDHoReCaReparto = @IDHoReCaReparto AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('HoReCa_Reparto: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM HoReCa_Reparto WHERE IDHoReCaReparto = @IDHoReCaReparto;
END
GO

CREATE PROCEDURE uspDelHoReCaReparto
  @IDHoReCaReparto int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM HoReCa_Reparto WHERE IDHoReCaReparto = @IDHoReCaReparto AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('HoReCa_Reparto: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsHoReCaCentroPrep
  @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @TimeStampCol binary(8) OUTPUT, @IDHoReCaCentroPrep int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO HoReCa_CentroPreparazione (IDPV, Codice, Descrizione)
  VALUES (@IDPV, @Codice, @Descrizione);
  SET @IDHoReCaCentroPrep = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM HoReCa_CentroPreparazione WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep;
END
GO

CREATE PROCEDURE uspUpdHoReCaCentroPrep
  @IDHoReCaCentroPrep int, @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE HoReCa_CentroPreparazione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione
   WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('HoReCa_CentroPreparazione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM HoReCa_CentroPreparazione WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep;
END
GO

CREATE PROCEDURE uspDelHoReCaCentroPrep
  @IDHoReCaCentroPrep int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM HoReCa_CentroPreparazione WHERE IDHoReCaCentroPrep = @IDHoReCaCentroPrep AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('HoReCa_CentroPreparazione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsBancoBilancia
  @Numero tinyint, @Descrizione nvarchar(100), @PrefissoEANSingleTicket nvarchar(20), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDBancoBilancia int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO BancoBilancia (Numero, Descrizione, PrefissoEANSingleTicket, Nota)
  VALUES (@Numero, @Descrizione, @PrefissoEANSingleTicket, @Nota);
  SET @IDBancoBilancia = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM BancoBilancia WHERE IDBancoBilancia = @IDBancoBilancia;
END
GO

CREATE PROCEDURE uspUpdBancoBilancia
  @IDBancoBilancia int, @Numero tinyint, @Descrizione nvarchar(100), @PrefissoEANSingleTicket nvarchar(20),
  @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE BancoBilancia SET Numero = @Numero, Descrizione = @Descrizione, PrefissoEANSingleTicket = @PrefissoEANSingleTicket,
    Nota = @Nota
   WHERE IDBancoBilancia = @IDBancoBilancia AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('BancoBilancia: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM BancoBilancia WHERE IDBancoBilancia = @IDBancoBilancia;
END
GO

CREATE PROCEDURE uspDelBancoBilancia
  @IDBancoBilancia int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM BancoBilancia WHERE IDBancoBilancia = @IDBancoBilancia AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('BancoBilancia: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsLayoutEtichetta
  @Codice nvarchar(20), @CodTipo int, @Descrizione nvarchar(100), @FileLayout nvarchar(260), @FLDefault bit,
  @TimeStampCol binary(8) OUTPUT, @IDLayoutEtichetta int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Etichetta_Layout (Codice, CodTipo, Descrizione, FileLayout, FLDefault)
  VALUES (@Codice, @CodTipo, @Descrizione, @FileLayout, @FLDefault);
  SET @IDLayoutEtichetta = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Etichetta_Layout WHERE IDLayoutEtichetta = @IDLayoutEtichetta;
END
GO

CREATE PROCEDURE uspUpdLayoutEtichetta
  @IDLayoutEtichetta int, @Codice nvarchar(20), @CodTipo int, @Descrizione nvarchar(100),
  @FileLayout nvarchar(260), @FLDefault bit,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Etichetta_Layout SET Codice = @Codice, CodTipo = @CodTipo, Descrizione = @Descrizione, FileLayout = @FileLayout,
    FLDefault = @FLDefault
   WHERE IDLayoutEtichetta = @IDLayoutEtichetta AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Etichetta_Layout: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Etichetta_Layout WHERE IDLayoutEtichetta = @IDLayoutEtichetta;
END
GO

CREATE PROCEDURE uspDelLayoutEtichetta
  @IDLayoutEtichetta int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Etichetta_Layout WHERE IDLayoutEtichetta = @IDLayoutEtichetta AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Etichetta_Layout: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsProvenienza
  @Codice nvarchar(20), @Descrizione nvarchar(100),
  @TimeStampCol binary(8) OUTPUT, @IDProvenienza int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Provenienza (Codice, Descrizione)
  VALUES (@Codice, @Descrizione);
  SET @IDProvenienza = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Provenienza WHERE IDProvenienza = @IDProvenienza;
END
GO

CREATE PROCEDURE uspUpdProvenienza
  @IDProvenienza int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Provenienza SET Codice = @Codice, Descrizione = @Descrizione
   WHERE IDProvenienza = @IDProvenienza AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Provenienza: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Provenienza WHERE IDProvenienza = @IDProvenienza;
END
GO

CREATE PROCEDURE uspDelProvenienza
  @IDProvenienza int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Provenienza WHERE IDProvenienza = @IDProvenienza AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Provenienza: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsComposizione
  @Codice nvarchar(20), @Descrizione nvarchar(100),
  @TimeStampCol binary(8) OUTPUT, @IDComposizione int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Composizione (Codice, Descrizione)
  VALUES (@Codice, @Descrizione);
  SET @IDComposizione = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM Composizione WHERE IDComposizione = @IDComposizione;
END
GO

CREATE PROCEDURE uspUpdComposizione
  @IDComposizione int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Composizione SET Codice = @Codice, Descrizione = @Descrizione
   WHERE IDComposizione = @IDComposizione AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Composizione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM Composizione WHERE IDComposizione = @IDComposizione;
END
GO

CREATE PROCEDURE uspDelComposizione
  @IDComposizione int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Composizione WHERE IDComposizione = @IDComposizione AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Composizione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRegistratoreCassa
  @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @CodModelloPrinter int, @CodSottoModelloPrinter smallint,
  @FP_ComPort nvarchar(20), @FP_BaudRate int, @FP_DataBits tinyint, @FP_Parity tinyint, @FP_StopBits tinyint, @FP_NumTransOnStart bit,
  @TPTouch_PathCartellaDati nvarchar(255), @TPTouch_RemoteCmdAddress nvarchar(100), @TPTouch_RemoteCmdPort int,
  @TimeStampCol binary(8) OUTPUT, @IDRegCassa int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RegistratoreCassa (IDPV, Codice, Descrizione, CodModelloPrinter, CodSottoModelloPrinter,
         FP_ComPort, FP_BaudRate, FP_DataBits, FP_Parity, FP_StopBits, FP_NumTransOnStart,
         TPTouch_PathCartellaDati, TPTouch_RemoteCmdAddress, TPTouch_RemoteCmdPort)
  VALUES (@IDPV, @Codice, @Descrizione, @CodModelloPrinter, @CodSottoModelloPrinter,
         @FP_ComPort, @FP_BaudRate, @FP_DataBits, @FP_Parity, @FP_StopBits, @FP_NumTransOnStart,
         @TPTouch_PathCartellaDati, @TPTouch_RemoteCmdAddress, @TPTouch_RemoteCmdPort);
  SET @IDRegCassa = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa WHERE IDRegCassa = @IDRegCassa;
END
GO

CREATE PROCEDURE uspUpdRegistratoreCassa
  @IDRegCassa int, @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @CodModelloPrinter int, @CodSottoModelloPrinter smallint,
  @FP_ComPort nvarchar(20), @FP_BaudRate int, @FP_DataBits tinyint, @FP_Parity tinyint, @FP_StopBits tinyint, @FP_NumTransOnStart bit,
  @TPTouch_PathCartellaDati nvarchar(255), @TPTouch_RemoteCmdAddress nvarchar(100), @TPTouch_RemoteCmdPort int,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RegistratoreCassa SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione,
         CodModelloPrinter = @CodModelloPrinter, CodSottoModelloPrinter = @CodSottoModelloPrinter,
         FP_ComPort = @FP_ComPort, FP_BaudRate = @FP_BaudRate, FP_DataBits = @FP_DataBits, FP_Parity = @FP_Parity,
         FP_StopBits = @FP_StopBits, FP_NumTransOnStart = @FP_NumTransOnStart,
         TPTouch_PathCartellaDati = @TPTouch_PathCartellaDati, TPTouch_RemoteCmdAddress = @TPTouch_RemoteCmdAddress,
         TPTouch_RemoteCmdPort = @TPTouch_RemoteCmdPort
   WHERE IDRegCassa = @IDRegCassa AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa WHERE IDRegCassa = @IDRegCassa;
END
GO

CREATE PROCEDURE uspDelRegistratoreCassa
  @IDRegCassa int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RegistratoreCassa WHERE IDRegCassa = @IDRegCassa AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRegistratoreCassaOperatore
  @IDPV int, @FLAbilitato bit, @Codice nvarchar(10), @Password nvarchar(100), @Descrizione nvarchar(100),
  @CodAbilitazioni bigint, @CodRapporti bigint,
  @PrelievoMax decimal(18,2), @PrelievoMin decimal(18,2), @VersamentoMax decimal(18,2), @VersamentoMin decimal(18,2),
  @ResoMax decimal(18,2), @ResoMin decimal(18,2), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDOperatoreRegCassa int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RegistratoreCassa_Operatore (IDPV, FLAbilitato, Codice, Password, Descrizione, CodAbilitazioni, CodRapporti,
         PrelievoMax, PrelievoMin, VersamentoMax, VersamentoMin, ResoMax, ResoMin, Nota)
  VALUES (@IDPV, @FLAbilitato, @Codice, @Password, @Descrizione, @CodAbilitazioni, @CodRapporti,
         @PrelievoMax, @PrelievoMin, @VersamentoMax, @VersamentoMin, @ResoMax, @ResoMin, @Nota);
  SET @IDOperatoreRegCassa = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa;
END
GO

CREATE PROCEDURE uspUpdRegistratoreCassaOperatore
  @IDOperatoreRegCassa int, @IDPV int, @FLAbilitato bit, @Codice nvarchar(10), @Password nvarchar(100), @Descrizione nvarchar(100),
  @CodAbilitazioni bigint, @CodRapporti bigint,
  @PrelievoMax decimal(18,2), @PrelievoMin decimal(18,2), @VersamentoMax decimal(18,2), @VersamentoMin decimal(18,2),
  @ResoMax decimal(18,2), @ResoMin decimal(18,2), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RegistratoreCassa_Operatore SET IDPV = @IDPV, FLAbilitato = @FLAbilitato, Codice = @Codice, Password = @Password,
         Descrizione = @Descrizione, CodAbilitazioni = @CodAbilitazioni, CodRapporti = @CodRapporti,
         PrelievoMax = @PrelievoMax, PrelievoMin = @PrelievoMin, VersamentoMax = @VersamentoMax, VersamentoMin = @VersamentoMin,
         ResoMax = @ResoMax, ResoMin = @ResoMin, Nota = @Nota
   WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa_Operatore: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa;
END
GO

CREATE PROCEDURE uspDelRegistratoreCassaOperatore
  @IDOperatoreRegCassa int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RegistratoreCassa_Operatore WHERE IDOperatoreRegCassa = @IDOperatoreRegCassa AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa_Operatore: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRegistratoreCassaTender
  @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100), @FLContanti bit, @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDTenderRegCassa int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RegistratoreCassa_Tender (IDPV, Codice, Descrizione, FLContanti, Nota)
  VALUES (@IDPV, @Codice, @Descrizione, @FLContanti, @Nota);
  SET @IDTenderRegCassa = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Tender WHERE IDTenderRegCassa = @IDTenderRegCassa;
END
GO

CREATE PROCEDURE uspUpdRegistratoreCassaTender
  @IDTenderRegCassa int, @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100), @FLContanti bit, @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RegistratoreCassa_Tender SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione, FLContanti = @FLContanti, Nota = @Nota
   WHERE IDTenderRegCassa = @IDTenderRegCassa AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa_Tender: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_Tender WHERE IDTenderRegCassa = @IDTenderRegCassa;
END
GO

CREATE PROCEDURE uspDelRegistratoreCassaTender
  @IDTenderRegCassa int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM RegistratoreCassa_Tender WHERE IDTenderRegCassa = @IDTenderRegCassa AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa_Tender: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsRegCassaEOD
  @IDRegCassa int, @NumChiusura int, @Data datetime,
  @Corrispettivo decimal(18,2), @Progressivo decimal(18,2),
  @ValAnnulli decimal(18,2), @ValResi decimal(18,2), @ValSconti decimal(18,2),
  @NumTransAbortite smallint, @ValTransAbortite decimal(18,2),
  @CodStatoTrasm smallint, @IDTrasm bigint,
  @TimeStampCol binary(8) OUTPUT, @IDRegCassaEOD bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RegistratoreCassa_EOD (IDRegCassa, NumChiusura, Data, Corrispettivo, Progressivo,
         ValAnnulli, ValResi, ValSconti, NumTransAbortite, ValTransAbortite, CodStatoTrasm, IDTrasm)
  VALUES (@IDRegCassa, @NumChiusura, @Data, @Corrispettivo, @Progressivo,
         @ValAnnulli, @ValResi, @ValSconti, @NumTransAbortite, @ValTransAbortite, @CodStatoTrasm, @IDTrasm);
  SET @IDRegCassaEOD = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_EOD WHERE IDRegCassaEOD = @IDRegCassaEOD;
END
GO

CREATE PROCEDURE uspUpdRegCassaEOD
  @IDRegCassaEOD bigint, @IDRegCassa int, @NumChiusura int, @Data datetime,
  @Corrispettivo decimal(18,2), @Progressivo decimal(18,2),
  @ValAnnulli decimal(18,2), @ValResi decimal(18,2), @ValSconti decimal(18,2),
  @NumTransAbortite smallint, @ValTransAbortite decimal(18,2),
  @CodStatoTrasm smallint, @IDTrasm bigint,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RegistratoreCassa_EOD SET IDRegCassa = @IDRegCassa, NumChiusura = @NumChiusura, Data = @Data,
         Corrispettivo = @Corrispettivo, Progressivo = @Progressivo,
         ValAnnulli = @ValAnnulli, ValResi = @ValResi, ValSconti = @ValSconti,
         NumTransAbortite = @NumTransAbortite, ValTransAbortite = @ValTransAbortite,
         CodStatoTrasm = @CodStatoTrasm, IDTrasm = @IDTrasm
   WHERE IDRegCassaEOD = @IDRegCassaEOD AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa_EOD: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_EOD WHERE IDRegCassaEOD = @IDRegCassaEOD;
END
GO

CREATE PROCEDURE uspInsRegCassaRiepilogoIVA
  @IDRegCassaEOD bigint, @Aliquota decimal(5,2), @Imponibile decimal(18,2), @Imposta decimal(18,2), @Totale decimal(18,2),
  @TimeStampCol binary(8) OUTPUT, @IDRegCassaRiepilogoIVA bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO RegistratoreCassa_RiepilogoIVA (IDRegCassaEOD, Aliquota, Imponibile, Imposta, Totale)
  VALUES (@IDRegCassaEOD, @Aliquota, @Imponibile, @Imposta, @Totale);
  SET @IDRegCassaRiepilogoIVA = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_RiepilogoIVA WHERE IDRegCassaRiepilogoIVA = @IDRegCassaRiepilogoIVA;
END
GO

CREATE PROCEDURE uspUpdRegCassaRiepilogoIVA
  @IDRegCassaRiepilogoIVA bigint, @IDRegCassaEOD bigint, @Aliquota decimal(5,2),
  @Imponibile decimal(18,2), @Imposta decimal(18,2), @Totale decimal(18,2),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE RegistratoreCassa_RiepilogoIVA SET IDRegCassaEOD = @IDRegCassaEOD, Aliquota = @Aliquota,
         Imponibile = @Imponibile, Imposta = @Imposta, Totale = @Totale
   WHERE IDRegCassaRiepilogoIVA = @IDRegCassaRiepilogoIVA AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('RegistratoreCassa_RiepilogoIVA: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM RegistratoreCassa_RiepilogoIVA WHERE IDRegCassaRiepilogoIVA = @IDRegCassaRiepilogoIVA;
END
GO

CREATE PROCEDURE uspInsEDrawer
  @IDPV int, @CodTipo smallint, @Codice int, @Descrizione nvarchar(100), @FLCashboxMonete bit, @FLCashboxBanconote bit,
  @TimeStampCol binary(8) OUTPUT, @IDEDrawer int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO EDrawer (IDPV, CodTipo, Codice, Descrizione, FLCashboxMonete, FLCashboxBanconote)
  VALUES (@IDPV, @CodTipo, @Codice, @Descrizione, @FLCashboxMonete, @FLCashboxBanconote);
  SET @IDEDrawer = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM EDrawer WHERE IDEDrawer = @IDEDrawer;
END
GO

CREATE PROCEDURE uspUpdEDrawer
  @IDEDrawer int, @IDPV int, @CodTipo smallint, @Codice int, @Descrizione nvarchar(100), @FLCashboxMonete bit, @FLCashboxBanconote bit,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE EDrawer SET IDPV = @IDPV, CodTipo = @CodTipo, Codice = @Codice, Descrizione = @Descrizione,
         FLCashboxMonete = @FLCashboxMonete, FLCashboxBanconote = @FLCashboxBanconote
   WHERE IDEDrawer = @IDEDrawer AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('EDrawer: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM EDrawer WHERE IDEDrawer = @IDEDrawer;
END
GO

CREATE PROCEDURE uspDelEDrawer
  @IDEDrawer int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM EDrawer WHERE IDEDrawer = @IDEDrawer AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('EDrawer: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

-- @FLInfoVerificatate is spelled as the library passes it.
CREATE PROCEDURE uspInsInfoCtrlIncasso
  @IDPV int, @IDRegCassa int, @Data datetime, @Corrispettivo decimal(18,2), @SaldoCassaIniziale decimal(18,2),
  @VersamentiBanca decimal(18,2), @UsciteCassa decimal(18,2), @FLInfoVerificatate bit, @LogModifiche nvarchar(max),
  @Nota nvarchar(max), @TimeStampCol binary(8) OUTPUT, @IDInfoCtrlIncasso bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO InfoCtrlIncasso (IDPV, IDRegCassa, Data, Corrispettivo, SaldoCassaIniziale, VersamentiBanca, UsciteCassa,
         FLInfoVerificate, LogModifiche, Nota)
  VALUES (@IDPV, @IDRegCassa, @Data, @Corrispettivo, @SaldoCassaIniziale, @VersamentiBanca, @UsciteCassa,
         @FLInfoVerificatate, @LogModifiche, @Nota);
  SET @IDInfoCtrlIncasso = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso;
END
GO

CREATE PROCEDURE uspUpdInfoCtrlIncasso
  @IDInfoCtrlIncasso bigint, @IDPV int, @IDRegCassa int, @Data datetime, @Corrispettivo decimal(18,2),
  @SaldoCassaIniziale decimal(18,2), @VersamentiBanca decimal(18,2), @UsciteCassa decimal(18,2),
  @FLInfoVerificatate bit, @LogModifiche nvarchar(max), @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE InfoCtrlIncasso SET IDPV = @IDPV, IDRegCassa = @IDRegCassa, Data = @Data, Corrispettivo = @Corrispettivo,
         SaldoCassaIniziale = @SaldoCassaIniziale, VersamentiBanca = @VersamentiBanca, UsciteCassa = @UsciteCassa,
         FLInfoVerificate = @FLInfoVerificatate, LogModifiche = @LogModifiche, Nota = @Nota
   WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('InfoCtrlIncasso: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso;
END
GO

CREATE PROCEDURE uspInsInfoCtrlIncasso_AliquotaIVA
  @IDInfoCtrlIncasso bigint, @Aliquota decimal(5,2), @Importo decimal(18,2), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO InfoCtrlIncasso_AliquotaIVA (IDInfoCtrlIncasso, Aliquota, Importo, Nota)
  VALUES (@IDInfoCtrlIncasso, @Aliquota, @Importo, @Nota);
  SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso_AliquotaIVA
   WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso AND Aliquota = @Aliquota;
END
GO

CREATE PROCEDURE uspInsInfoCtrlIncasso_CricuitoCashless
  @IDInfoCtrlIncasso bigint, @IDCircuitoCassless int, @Importo decimal(18,2), @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO InfoCtrlIncasso_CricuitoCashless (IDInfoCtrlIncasso, IDCircuitoCassless, Importo, Nota)
  VALUES (@IDInfoCtrlIncasso, @IDCircuitoCassless, @Importo, @Nota);
  SELECT @TimeStampCol = TimeStampCol FROM InfoCtrlIncasso_CricuitoCashless
   WHERE IDInfoCtrlIncasso = @IDInfoCtrlIncasso AND IDCircuitoCassless = @IDCircuitoCassless;
END
GO

CREATE PROCEDURE uspGetCalendarioPuntoVendita
  @IDPV int, @Anno int
AS
BEGIN
  SET NOCOUNT ON;
  SELECT IDPV, Data, FLGiornoChiusura, FLDCImportato
    FROM PuntoVendita_Calendario
   WHERE IDPV = @IDPV AND DATEPART(yy, Data) = @Anno
   ORDER BY Data;
END
GO

CREATE PROCEDURE uspInsMagProd
  @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @TimeStampCol binary(8) OUTPUT, @IDMagProd int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO MagazzinoProduzione (IDPV, Codice, Descrizione) VALUES (@IDPV, @Codice, @Descrizione);
  SET @IDMagProd = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM MagazzinoProduzione WHERE IDMagProd = @IDMagProd;
END
GO

CREATE PROCEDURE uspUpdMagProd
  @IDMagProd int, @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE MagazzinoProduzione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione
   WHERE IDMagProd = @IDMagProd AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('MagazzinoProduzione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM MagazzinoProduzione WHERE IDMagProd = @IDMagProd;
END
GO

CREATE PROCEDURE uspDelMagProd
  @IDMagProd int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM MagazzinoProduzione WHERE IDMagProd = @IDMagProd AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('MagazzinoProduzione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsOperatoreProd
  @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100), @CostoOrario decimal(18,4), @FLAttivo bit,
  @TimeStampCol binary(8) OUTPUT, @IDOperatoreProd int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO OperatoreProduzione (IDPV, Codice, Descrizione, CostoOrario, FLAttivo)
  VALUES (@IDPV, @Codice, @Descrizione, @CostoOrario, @FLAttivo);
  SET @IDOperatoreProd = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM OperatoreProduzione WHERE IDOperatoreProd = @IDOperatoreProd;
END
GO

CREATE PROCEDURE uspUpdOperatoreProd
  @IDOperatoreProd int, @IDPV int, @Codice nvarchar(20), @Descrizione nvarchar(100), @CostoOrario decimal(18,4),
  @FLAttivo bit, @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE OperatoreProduzione SET IDPV = @IDPV, Codice = @Codice, Descrizione = @Descrizione,
         CostoOrario = @CostoOrario, FLAttivo = @FLAttivo
   WHERE IDOperatoreProd = @IDOperatoreProd AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('OperatoreProduzione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM OperatoreProduzione WHERE IDOperatoreProd = @IDOperatoreProd;
END
GO

CREATE PROCEDURE uspDelOperatoreProd
  @IDOperatoreProd int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM OperatoreProduzione WHERE IDOperatoreProd = @IDOperatoreProd AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('OperatoreProduzione: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsCompDistintaBase
  @CodTipo smallint, @Codice nvarchar(20), @Descrizione nvarchar(100), @CodTipoUtilizzo smallint,
  @PercScarto decimal(9,4), @TimeStampCol binary(8) OUTPUT, @IDCompDistintaBase int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ComponenteDistintaBase (CodTipo, Codice, Descrizione, CodTipoUtilizzo, PercScarto)
  VALUES (@CodTipo, @Codice, @Descrizione, @CodTipoUtilizzo, @PercScarto);
  SET @IDCompDistintaBase = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM ComponenteDistintaBase WHERE IDCompDistintaBase = @IDCompDistintaBase;
END
GO

CREATE PROCEDURE uspUpdCompDistintaBase
  @IDCompDistintaBase int, @CodTipo smallint, @Codice nvarchar(20), @Descrizione nvarchar(100),
  @CodTipoUtilizzo smallint, @PercScarto decimal(9,4),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ComponenteDistintaBase SET CodTipo = @CodTipo, Codice = @Codice, Descrizione = @Descrizione,
         CodTipoUtilizzo = @CodTipoUtilizzo, PercScarto = @PercScarto
   WHERE IDCompDistintaBase = @IDCompDistintaBase AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ComponenteDistintaBase: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM ComponenteDistintaBase WHERE IDCompDistintaBase = @IDCompDistintaBase;
END
GO

CREATE PROCEDURE uspDelCompDistintaBase
  @IDCompDistintaBase int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ComponenteDistintaBase WHERE IDCompDistintaBase = @IDCompDistintaBase AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ComponenteDistintaBase: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspGetAssortimentoCompMagProd
  @IDMagProd int
AS
BEGIN
  SET NOCOUNT ON;
  SELECT A.IDMagProd, C.IDCompDistintaBase, C.CodTipo, C.Codice, C.Descrizione, C.CodTipoUtilizzo, C.PercScarto
    FROM AssortimentoCompMagProd A
   INNER JOIN ComponenteDistintaBase C ON C.IDCompDistintaBase = A.IDCompDistintaBase
   WHERE A.IDMagProd = @IDMagProd
   ORDER BY C.Codice;
END
GO

CREATE PROCEDURE uspSaveCompMagProdDiffInv
  @IDCompDistintaBase int, @IDMagProd int, @IDUnitaMisura int, @Data datetime, @QtaDiffInv decimal(18,4)
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE CompMagProdDiffInv SET QtaDiffInv = @QtaDiffInv
   WHERE IDCompDistintaBase = @IDCompDistintaBase AND IDMagProd = @IDMagProd
     AND IDUnitaMisura = @IDUnitaMisura AND Data = @Data;
  IF @@ROWCOUNT = 0
    INSERT INTO CompMagProdDiffInv (IDCompDistintaBase, IDMagProd, IDUnitaMisura, Data, QtaDiffInv)
    VALUES (@IDCompDistintaBase, @IDMagProd, @IDUnitaMisura, @Data, @QtaDiffInv);
END
GO

CREATE PROCEDURE uspInsImpExcelTestata
  @CodTipo smallint, @Descrizione nvarchar(100), @FullFileName nvarchar(260), @FLRigaTestata bit,
  @OffSetRighe smallint, @NomeFoglio nvarchar(100), @IDClusterPrezzi int, @IDFornitore int, @IDReparto int,
  @IDCategoria int, @IDClasse int, @IDAliquotaIVA int, @IDUnitaMisuraAcq int, @FLSelFile bit,
  @FLAzzeraOrdinabilita bit, @FLChiediDateValidita bit, @FLImportaDescArtForn bit, @FLUsaPrimoFoglio bit,
  @FLUsaDescrArtForn bit, @FLUsaUnitaMisuraConf bit, @FLUsaUnitaMisuraAcq bit, @FLUsaAlberoMerceologico bit,
  @FLUsaPrezzoVendConsigliato bit, @FLSpostaCodiciCassa bit, @FLSpostaCodiciArtForn bit,
  @DecArrotondamento tinyint, @Nota nvarchar(max),
  @TimeStampCol binary(8) OUTPUT, @IDImpExcelTestata int OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ImpExcelTestata (CodTipo, Descrizione, FullFileName, FLRigaTestata, OffSetRighe, NomeFoglio,
         IDClusterPrezzi, IDFornitore, IDReparto, IDCategoria, IDClasse, IDAliquotaIVA, IDUnitaMisuraAcq,
         FLSelFile, FLAzzeraOrdinabilita, FLChiediDateValidita, FLImportaDescArtForn, FLUsaPrimoFoglio,
         FLUsaDescrArtForn, FLUsaUnitaMisuraConf, FLUsaUnitaMisuraAcq, FLUsaAlberoMerceologico,
         FLUsaPrezzoVendConsigliato, FLSpostaCodiciCassa, FLSpostaCodiciArtForn, DecArrotondamento, Nota)
  VALUES (@CodTipo, @Descrizione, @FullFileName, @FLRigaTestata, @OffSetRighe, @NomeFoglio,
         @IDClusterPrezzi, @IDFornitore, @IDReparto, @IDCategoria, @IDClasse, @IDAliquotaIVA, @IDUnitaMisuraAcq,
         @FLSelFile, @FLAzzeraOrdinabilita, @FLChiediDateValidita, @FLImportaDescArtForn, @FLUsaPrimoFoglio,
         @FLUsaDescrArtForn, @FLUsaUnitaMisuraConf, @FLUsaUnitaMisuraAcq, @FLUsaAlberoMerceologico,
         @FLUsaPrezzoVendConsigliato, @FLSpostaCodiciCassa, @FLSpostaCodiciArtForn, @DecArrotondamento, @Nota);
  SET @IDImpExcelTestata = SCOPE_IDENTITY();
  SELECT @TimeStampCol = TimeStampCol FROM ImpExcelTestata WHERE IDImpExcelTestata = @IDImpExcelTestata;
END
GO

CREATE PROCEDURE uspUpdImpExcelTestata
  @IDImpExcelTestata int,
  @CodTipo smallint, @Descrizione nvarchar(100), @FullFileName nvarchar(260), @FLRigaTestata bit,
  @OffSetRighe smallint, @NomeFoglio nvarchar(100), @IDClusterPrezzi int, @IDFornitore int, @IDReparto int,
  @IDCategoria int, @IDClasse int, @IDAliquotaIVA int, @IDUnitaMisuraAcq int, @FLSelFile bit,
  @FLAzzeraOrdinabilita bit, @FLChiediDateValidita bit, @FLImportaDescArtForn bit, @FLUsaPrimoFoglio bit,
  @FLUsaDescrArtForn bit, @FLUsaUnitaMisuraConf bit, @FLUsaUnitaMisuraAcq bit, @FLUsaAlberoMerceologico bit,
  @FLUsaPrezzoVendConsigliato bit, @FLSpostaCodiciCassa bit, @FLSpostaCodiciArtForn bit,
  @DecArrotondamento tinyint, @Nota nvarchar(max),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ImpExcelTestata SET CodTipo = @CodTipo, Descrizione = @Descrizione, FullFileName = @FullFileName,
         FLRigaTestata = @FLRigaTestata, OffSetRighe = @OffSetRighe, NomeFoglio = @NomeFoglio,
         IDClusterPrezzi = @IDClusterPrezzi, IDFornitore = @IDFornitore, IDReparto = @IDReparto,
         IDCategoria = @IDCategoria, IDClasse = @IDClasse, IDAliquotaIVA = @IDAliquotaIVA,
         IDUnitaMisuraAcq = @IDUnitaMisuraAcq, FLSelFile = @FLSelFile, FLAzzeraOrdinabilita = @FLAzzeraOrdinabilita,
         FLChiediDateValidita = @FLChiediDateValidita, FLImportaDescArtForn = @FLImportaDescArtForn,
         FLUsaPrimoFoglio = @FLUsaPrimoFoglio, FLUsaDescrArtForn = @FLUsaDescrArtForn,
         FLUsaUnitaMisuraConf = @FLUsaUnitaMisuraConf, FLUsaUnitaMisuraAcq = @FLUsaUnitaMisuraAcq,
         FLUsaAlberoMerceologico = @FLUsaAlberoMerceologico, FLUsaPrezzoVendConsigliato = @FLUsaPrezzoVendConsigliato,
         FLSpostaCodiciCassa = @FLSpostaCodiciCassa, FLSpostaCodiciArtForn = @FLSpostaCodiciArtForn,
         DecArrotondamento = @DecArrotondamento, Nota = @Nota
   WHERE IDImpExcelTestata = @IDImpExcelTestata AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ImpExcelTestata: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
  SELECT @TimeStampCol = TimeStampCol FROM ImpExcelTestata WHERE IDImpExcelTestata = @IDImpExcelTestata;
END
GO

CREATE PROCEDURE uspDelImpExcelTestata
  @IDImpExcelTestata int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ImpExcelTestata WHERE IDImpExcelTestata = @IDImpExcelTestata AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ImpExcelTestata: the row was changed or deleted by another user.', 16, 1);
    RETURN 1;
  END
END
GO

CREATE PROCEDURE uspInsImpExcelMapColonna
  @IDImpExcelTestata int, @CodColonna nvarchar(10), @NomeColonna nvarchar(100), @NumColonna smallint,
  @CodInfoAnagExcel nvarchar(50), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ImpExcelMapColonna (IDImpExcelTestata, CodColonna, NomeColonna, NumColonna, CodInfoAnagExcel)
  VALUES (@IDImpExcelTestata, @CodColonna, @NomeColonna, @NumColonna, @CodInfoAnagExcel);
  SELECT @TimeStampCol = TimeStampCol FROM ImpExcelMapColonna WHERE IDImpExcelMapColonna = SCOPE_IDENTITY();
END
GO
