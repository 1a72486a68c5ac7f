-- Group D2 of the schema: HoReCa departments and preparation centres, scale counters, label layouts,
-- units of measure, origins, compositions and cashless circuits. Same conventions as Anag.sql.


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

CREATE VIEW viewHoReCa_Reparto AS
SELECT R.IDHoReCaReparto, R.IDPV, R.IDRepartoCassa, R.Codice, R.Descrizione, R.FLLotterie, R.FLBanco,
       R.FLTavoli, R.FLProfiloTerm1, R.FLProfiloTerm2, R.FLProfiloTerm3, R.IDAliquotaIVAVendita,
       R.IDAliquotaIVAMescita, R.TastoCodDimensione, R.TastoColoreSfondo, R.TastoColoreCarattere,
       R.TastoFontFLPredefinito, R.TastoFontSize, R.TastoFontName, R.TastoFontFLGrassetto, R.TimeStampCol
  FROM HoReCa_Reparto R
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

-- HoReCaCentriPrep ------------------------------------------------------------------------------------

CREATE TABLE HoReCa_CentroPreparazione (
  IDHoReCaCentroPrep int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewHoReCa_CentroPreparazione AS
SELECT C.IDHoReCaCentroPrep, C.IDPV, C.Codice, C.Descrizione, C.TimeStampCol
  FROM HoReCa_CentroPreparazione C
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

CREATE VIEW viewEtichetta_Layout AS
SELECT L.IDLayoutEtichetta, L.Codice, L.CodTipo, L.Descrizione, L.FileLayout, L.FLDefault, L.TimeStampCol
  FROM Etichetta_Layout L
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

-- Composizioni ----------------------------------------------------------------------------------------

CREATE TABLE Composizione (
  IDComposizione int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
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

-- CircuitiCashless (inherited calls only) -------------------------------------------------------------

CREATE TABLE CircuitoCashless (
  IDCircuitoCashless int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO
