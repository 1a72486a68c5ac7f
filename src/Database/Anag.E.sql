-- Sydadex.Anag schema, issue group E: cash registers and takings (registers, operators, tenders,
-- end-of-day closures and their VAT summaries, electronic drawers, takings checks, store calendar).
-- PuntoVendita (Anag.C1.sql) and CircuitoCashless (group D) are joined by name, not created here.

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

CREATE VIEW viewRegistratoreCassa AS
SELECT R.IDRegCassa, R.IDPV, R.Codice, R.Descrizione, R.CodModelloPrinter, R.CodSottoModelloPrinter,
       R.FP_DeviceName, R.FP_ComPort, R.FP_BaudRate, R.FP_DataBits, R.FP_Parity, R.FP_StopBits, R.FP_NumTransOnStart,
       R.TPTouch_RemoteCmdAddress, R.TPTouch_RemoteCmdPort, R.TPTouch_PathCartellaDati, R.TimeStampCol,
       ISNULL(P.IDClusterPrezzi, -1) AS IDClusterPrezzi
  FROM RegistratoreCassa R
  LEFT JOIN PuntoVendita P ON P.IDPV = R.IDPV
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

CREATE VIEW viewRegistratoreCassa_Operatore AS
SELECT O.IDOperatoreRegCassa, O.IDPV, O.FLAbilitato, O.Codice, O.Password, O.Descrizione, O.CodAbilitazioni, O.CodRapporti,
       O.PrelievoMax, O.PrelievoMin, O.VersamentoMax, O.VersamentoMin, O.ResoMax, O.ResoMin, O.Nota, O.TimeStampCol
  FROM RegistratoreCassa_Operatore O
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

CREATE VIEW viewRegistratoreCassa_EOD AS
SELECT E.IDRegCassaEOD, E.IDRegCassa, E.NumChiusura, E.Data, E.Corrispettivo, E.Progressivo,
       E.ValAnnulli, E.ValResi, E.ValSconti, E.NumTransAbortite, E.ValTransAbortite,
       E.CodStatoTrasm, E.IDTrasm, E.FLEsportato, E.TimeStampCol
  FROM RegistratoreCassa_EOD E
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

CREATE VIEW viewRegistratoreCassa_RiepilogoIVA AS
SELECT R.IDRegCassaRiepilogoIVA, R.IDRegCassaEOD, R.Aliquota, R.Imponibile, R.Imposta, R.Totale, R.FLEsportato, R.TimeStampCol
  FROM RegistratoreCassa_RiepilogoIVA R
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

CREATE VIEW viewEDrawer AS
SELECT D.IDEDrawer, D.IDPV, D.CodTipo, D.Codice, D.Descrizione, D.FLCashboxMonete, D.FLCashboxBanconote, D.TimeStampCol
  FROM EDrawer D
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

CREATE VIEW viewInfoCtrlIncasso AS
SELECT I.IDInfoCtrlIncasso, I.IDPV, I.IDRegCassa, I.Data, I.Corrispettivo, I.SaldoCassaIniziale, I.VersamentiBanca,
       I.UsciteCassa, I.FLInfoVerificate, I.LogModifiche, I.Nota, I.TimeStampCol
  FROM InfoCtrlIncasso I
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

-- InfoCtrlIncassi_AliquoteIVA (keyed by IDInfoCtrlIncasso and Aliquota) ------------------------------

CREATE TABLE InfoCtrlIncasso_AliquotaIVA (
  IDInfoCtrlIncasso bigint NOT NULL,
  Aliquota decimal(5,2) NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewInfoCtrlIncasso_AliquotaIVA AS
SELECT A.IDInfoCtrlIncasso, A.Aliquota, A.Importo, A.Nota, A.TimeStampCol
  FROM InfoCtrlIncasso_AliquotaIVA A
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

-- InfoCtrlIncassi_CircuitiCashless (names spelled as the library writes them) -------------------------

CREATE TABLE InfoCtrlIncasso_CricuitoCashless (
  IDInfoCtrlIncasso bigint NOT NULL,
  IDCircuitoCassless int NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT (0),
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewInfoCtrlIncasso_CricuitoCashless AS
SELECT I.IDInfoCtrlIncasso, I.IDCircuitoCassless, I.Importo, I.Nota, I.TimeStampCol,
       C.Descrizione AS DescrCircuitoCashless
  FROM InfoCtrlIncasso_CricuitoCashless I
  LEFT JOIN CircuitoCashless C ON C.IDCircuitoCashless = I.IDCircuitoCassless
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

-- InfoCtrlIncassi_AliquotaIVAFattScontrino: the class reads only the view (keyed by IDInfoCtrlIncasso
-- and Aliquota); the view shows the VAT amounts of receipts invoiced during a takings check.

CREATE TABLE InfoCtrlIncasso_AliquotaIVAFattScontrino (
  IDInfoCtrlIncasso bigint NOT NULL,
  Aliquota decimal(5,2) NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT (0)
)
GO

CREATE VIEW viewInfoCtrlIncasso_AliquotaIVAFattScontrino AS
SELECT F.IDInfoCtrlIncasso, F.Aliquota, F.Importo
  FROM InfoCtrlIncasso_AliquotaIVAFattScontrino F
GO

-- PuntoVenditaCalendario ----------------------------------------------------------------------------

CREATE TABLE PuntoVendita_Calendario (
  IDPV int NOT NULL,
  Data datetime NOT NULL,
  FLGiornoChiusura bit NOT NULL DEFAULT (0),
  FLDCImportato bit NOT NULL DEFAULT (0)
)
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
