-- Sydadex.Anag schema: the tables, views and stored procedures that the library names, for SQL Server.
-- Batches are separated by GO. Every table keeps a rowversion TimeStampCol for optimistic concurrency:
-- an insert returns the new ID and row version, an update or a delete matches the original row version
-- and raises an error when the row was changed or deleted in the meantime.

-- Agenti ---------------------------------------------------------------------------------------------

CREATE TABLE Agente (
  IDAgente int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  Nota nvarchar(max) NULL,
  TimeStampCol rowversion NOT NULL
)
GO

-- ClienteFatturazione is created in Anag.C2.sql (group C2).
CREATE VIEW viewAgente AS
SELECT A.IDAgente, A.Codice, A.Descrizione, A.Nota, A.TimeStampCol,
       (SELECT COUNT(*) FROM ClienteFatturazione C WHERE C.IDAgente = A.IDAgente) AS NumCliFatt
  FROM Agente A
GO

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
