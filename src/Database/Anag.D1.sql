-- Group D1 of the schema: VAT rates, the product hierarchy (categories, classes, subclasses), cash,
-- production and statistical departments, and the article rows that Categorie reads. Same conventions
-- as Anag.sql.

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

CREATE VIEW viewCategoria AS
SELECT T.IDCategoria, T.Codice, T.Descrizione, T.FLTabacchi, T.Nota, T.TimeStampCol
  FROM Categoria T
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

CREATE VIEW viewArticolo_PuntoVendita_Contatori AS
SELECT C.IDArt, C.IDPV, C.QtaGiacenza
  FROM Articolo_PuntoVendita_Contatori C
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

CREATE VIEW viewClasse AS
SELECT T.IDClasse, T.IDCategoria, T.Codice, T.Descrizione, T.Nota, T.IDRepartoCassa, T.TimeStampCol
  FROM Classe T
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

CREATE VIEW viewSottoClasse AS
SELECT T.IDSottoClasse, T.IDClasse, T.Codice, T.Descrizione, T.Nota, T.TimeStampCol
  FROM SottoClasse T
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

CREATE VIEW viewRepartiCassa AS
SELECT T.IDRepartoCassa, T.Codice, T.Descrizione, T.AliquotaIVA, T.PercMargine, T.FLTabacchi,
       T.IDBancoBilancia, T.CodiceCassa, T.FLDefault, T.TimeStampCol
  FROM RepartiCassa T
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

-- RepartiProd -----------------------------------------------------------------------------------------

CREATE TABLE RepartoProduzione (
  IDRepProd int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewRepartoProduzione AS
SELECT T.IDRepProd, T.IDPV, T.Codice, T.Descrizione, T.TimeStampCol
  FROM RepartoProduzione T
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

-- RepartiStatSede -------------------------------------------------------------------------------------

CREATE TABLE RepartoStatSede (
  IDRepStatSede int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW viewRepartoStatSede AS
SELECT T.IDRepStatSede, T.Codice, T.Descrizione, T.TimeStampCol
  FROM RepartoStatSede T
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
