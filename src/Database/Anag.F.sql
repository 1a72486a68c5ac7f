-- Sydadex.Anag schema, issue group F: production (warehouses, operators, bill-of-materials components and
-- their assortment per production warehouse), spreadsheet-import definitions and localized texts.
-- Same conventions as Anag.sql: a rowversion TimeStampCol per table; an insert returns the new ID and row
-- version, an update or a delete matches the original row version and raises an error when it is stale.

-- MagazziniProd --------------------------------------------------------------------------------------

CREATE TABLE MagazzinoProduzione (
  IDMagProd int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewMagazzinoProduzione AS
SELECT M.IDMagProd, M.IDPV, M.Codice, M.Descrizione, M.TimeStampCol
  FROM MagazzinoProduzione M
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

CREATE VIEW viewOperatoreProduzione AS
SELECT O.IDOperatoreProd, O.IDPV, O.Codice, O.Descrizione, O.CostoOrario, O.FLAttivo, O.TimeStampCol
  FROM OperatoreProduzione O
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

CREATE VIEW viewComponenteDistintaBase AS
SELECT C.IDCompDistintaBase, C.CodTipo, C.Codice, C.Descrizione, C.CodTipoUtilizzo, C.PercScarto,
       C.FLUtilizzato, C.TimeStampCol, N'' AS DescrTipo
  FROM ComponenteDistintaBase C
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
-- The view joins by name the tables of groups C and D: ClusterPrezzi, Fornitore, RepartiCassa,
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
