-- The database the library calls: tables, views and stored procedures, in T-SQL.
-- Row versions: every table the classes update or delete has TimeStampCol ROWVERSION; Upd and Del
-- match it and raise an error when no row matched.

CREATE TABLE PagamentiBase_Tipo (
  CodTipo SMALLINT NOT NULL PRIMARY KEY,
  Descrizione NVARCHAR(100) NOT NULL
);
GO
INSERT INTO PagamentiBase_Tipo (CodTipo, Descrizione) VALUES (0, 'Contanti'), (1, 'Manuale');
GO
CREATE TABLE ContoCorrente (
  IDContoCorrente INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Descrizione NVARCHAR(100) NOT NULL,
  ABI NVARCHAR(5) NULL,
  CAB NVARCHAR(5) NULL,
  Conto NVARCHAR(20) NULL
);
GO
CREATE TABLE Fornitore_Pagamenti (
  IDPagamentoForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDFornitore INT NOT NULL,
  CodTipo SMALLINT NOT NULL,
  Data DATETIME NOT NULL,
  IDContoCorrente INT NOT NULL,
  NumeroAssegno NVARCHAR(50) NULL,
  CROBonifico NVARCHAR(50) NULL,
  DataValuta DATETIME NOT NULL,
  InfoAggiuntive NVARCHAR(255) NULL,
  Nota NVARCHAR(1000) NULL,
  TimeStampCol ROWVERSION
);
GO
CREATE TABLE Fornitore_ScadenzarioPagamenti (
  IDScadenzaPagForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDFornitore INT NOT NULL,
  Data DATETIME NOT NULL,
  Importo DECIMAL(18,2) NOT NULL
);
GO
CREATE TABLE Fornitore_PagamentiScadenze (
  IDPagamentoScadenzaForn BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPagamentoForn BIGINT NOT NULL,
  IDScadenzaPagForn BIGINT NOT NULL,
  Importo DECIMAL(18,2) NULL,
  TimeStampCol ROWVERSION
);
GO
CREATE TABLE Fornitore_SchemaPagamento (
  IDSchemaPagForn INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice NVARCHAR(20) NULL,
  Descrizione NVARCHAR(100) NULL,
  CodTipoPagamento SMALLINT NOT NULL,
  FLDefault BIT NOT NULL DEFAULT 0,
  FLBuildin BIT NOT NULL DEFAULT 0,
  FLNoteCredito BIT NOT NULL DEFAULT 0,
  Nota NVARCHAR(1000) NULL,
  TimeStampCol ROWVERSION
);
GO
INSERT INTO Fornitore_SchemaPagamento (Codice, Descrizione, CodTipoPagamento, FLBuildin, FLNoteCredito)
VALUES ('NC', 'Nota di credito', 1, 1, 1);
GO
CREATE TABLE Fornitore_SchemaPagamento_Rata (
  IDSchemaPagFornRata INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDSchemaPagForn INT NOT NULL,
  Giorni SMALLINT NOT NULL,
  Percentuale DECIMAL(5,2) NOT NULL,
  FLFineMese BIT NOT NULL,
  CostoAggVal DECIMAL(18,2) NOT NULL,
  CostoAggPerc DECIMAL(5,2) NOT NULL,
  TimeStampCol ROWVERSION
);
GO
CREATE TABLE ClienteFatturazione_SchemaPagamento (
  IDSchemaPagClienteFatt INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice NVARCHAR(20) NULL,
  Descrizione NVARCHAR(100) NULL,
  CodTipoPagamento SMALLINT NOT NULL,
  IDContoCorrente INT NOT NULL,
  FLDefault BIT NOT NULL,
  FLDefaultEComm BIT NOT NULL,
  Nota NVARCHAR(1000) NULL,
  TimeStampCol ROWVERSION
);
GO
CREATE TABLE ClienteFatturazione_SchemaPagamento_Rata (
  IDSchemaPagClienteFattRata INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDSchemaPagClienteFatt INT NOT NULL,
  Giorni SMALLINT NOT NULL,
  Percentuale DECIMAL(5,2) NOT NULL,
  FLFineMese BIT NOT NULL,
  CostoAggVal DECIMAL(18,2) NOT NULL,
  CostoAggPerc DECIMAL(5,2) NOT NULL,
  TimeStampCol ROWVERSION
);
GO
CREATE TABLE ClienteFatturazione_ScadenzarioPagamenti (
  IDScadenzaPagClienteFatt BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDClienteFatturazione INT NOT NULL,
  Data DATETIME NOT NULL,
  Importo DECIMAL(18,2) NOT NULL
);
GO

CREATE VIEW viewFornitore_Pagamenti AS
SELECT p.*,
       (SELECT STRING_AGG(CAST(ps.IDScadenzaPagForn AS NVARCHAR(20)), '|') FROM Fornitore_PagamentiScadenze ps
        WHERE ps.IDPagamentoForn = p.IDPagamentoForn) AS IDsScadenzePagamento
FROM Fornitore_Pagamenti p;
GO
CREATE VIEW viewFornitore_PagamentiScadenze AS
SELECT ps.*, s.Importo AS ImportoScadenza
FROM Fornitore_PagamentiScadenze ps JOIN Fornitore_ScadenzarioPagamenti s ON s.IDScadenzaPagForn = ps.IDScadenzaPagForn;
GO
CREATE VIEW viewFornitore_ScadenzarioPagamenti AS
SELECT * FROM Fornitore_ScadenzarioPagamenti;
GO
CREATE VIEW viewFornitore_ScadenzarioPagamenti_Testata AS
SELECT MIN(IDScadenzaPagForn) AS IDFornScadenzaPagTestata, IDFornitore, Data
FROM Fornitore_ScadenzarioPagamenti GROUP BY IDFornitore, Data;
GO
CREATE VIEW viewClienteFatturazione_ScadenzarioPagamenti AS
SELECT * FROM ClienteFatturazione_ScadenzarioPagamenti;
GO
CREATE VIEW viewClienteFatturazione_ScadenzarioPagamenti_Testata AS
SELECT MIN(IDScadenzaPagClienteFatt) AS IDClienteFattScadenzaPagTestata, IDClienteFatturazione, Data
FROM ClienteFatturazione_ScadenzarioPagamenti GROUP BY IDClienteFatturazione, Data;
GO
CREATE VIEW viewFornitore_SchemaPagamento AS
SELECT * FROM Fornitore_SchemaPagamento;
GO
CREATE VIEW viewFornitore_SchemaPagamento_Rata AS
SELECT * FROM Fornitore_SchemaPagamento_Rata;
GO
CREATE VIEW viewClienteFatturazione_SchemaPagamento AS
SELECT s.*, t.Descrizione AS DescrTipoPagamento, c.Descrizione AS DescrContoCorrente,
       c.ABI AS ContoCorrenteABI, c.CAB AS ContoCorrenteCAB, c.Conto AS ContoCorrenteConto
FROM ClienteFatturazione_SchemaPagamento s
LEFT JOIN PagamentiBase_Tipo t ON t.CodTipo = s.CodTipoPagamento
LEFT JOIN ContoCorrente c ON c.IDContoCorrente = s.IDContoCorrente;
GO
CREATE VIEW viewClienteFatturazione_SchemaPagamento_Rata AS
SELECT * FROM ClienteFatturazione_SchemaPagamento_Rata;
GO

CREATE PROCEDURE uspInsPagamentoForn
  @IDFornitore INT, @CodTipo SMALLINT, @Data DATETIME, @IDContoCorrente INT, @NumeroAssegno NVARCHAR(50),
  @CROBonifico NVARCHAR(50), @DataValuta DATETIME, @InfoAggiuntive NVARCHAR(255), @Nota NVARCHAR(1000),
  @TimeStampCol BINARY(8) OUTPUT, @IDPagamentoForn BIGINT OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore_Pagamenti (IDFornitore, CodTipo, Data, IDContoCorrente, NumeroAssegno, CROBonifico, DataValuta, InfoAggiuntive, Nota)
  VALUES (@IDFornitore, @CodTipo, @Data, @IDContoCorrente, @NumeroAssegno, @CROBonifico, @DataValuta, @InfoAggiuntive, @Nota);
  SELECT @IDPagamentoForn = IDPagamentoForn, @TimeStampCol = TimeStampCol FROM Fornitore_Pagamenti WHERE IDPagamentoForn = SCOPE_IDENTITY();
END
GO
CREATE PROCEDURE uspUpdPagamentoForn
  @IDPagamentoForn BIGINT, @IDFornitore INT, @CodTipo SMALLINT, @Data DATETIME, @IDContoCorrente INT, @NumeroAssegno NVARCHAR(50),
  @CROBonifico NVARCHAR(50), @DataValuta DATETIME, @InfoAggiuntive NVARCHAR(255), @Nota NVARCHAR(1000),
  @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore_Pagamenti SET IDFornitore = @IDFornitore, CodTipo = @CodTipo, Data = @Data, IDContoCorrente = @IDContoCorrente,
         NumeroAssegno = @NumeroAssegno, CROBonifico = @CROBonifico, DataValuta = @DataValuta, InfoAggiuntive = @InfoAggiuntive, Nota = @Nota
  WHERE IDPagamentoForn = @IDPagamentoForn AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_Pagamenti: the row was changed or deleted by another user', 16, 1);
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_Pagamenti WHERE IDPagamentoForn = @IDPagamentoForn;
END
GO
CREATE PROCEDURE uspDelPagamentoForn @IDPagamentoForn BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore_Pagamenti WHERE IDPagamentoForn = @IDPagamentoForn AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_Pagamenti: the row was changed or deleted by another user', 16, 1);
END
GO
CREATE PROCEDURE uspInsPagamentoScadenzaFornitore
  @IDPagamentoForn BIGINT, @IDScadenzaPagForn BIGINT, @Importo DECIMAL(18,2),
  @TimeStampCol BINARY(8) OUTPUT, @IDPagamentoScadenzaForn BIGINT OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore_PagamentiScadenze (IDPagamentoForn, IDScadenzaPagForn, Importo) VALUES (@IDPagamentoForn, @IDScadenzaPagForn, @Importo);
  SELECT @IDPagamentoScadenzaForn = IDPagamentoScadenzaForn, @TimeStampCol = TimeStampCol FROM Fornitore_PagamentiScadenze
  WHERE IDPagamentoScadenzaForn = SCOPE_IDENTITY();
END
GO
CREATE PROCEDURE uspUpdPagamentoScadenzaFornitore
  @IDPagamentoScadenzaForn BIGINT, @IDPagamentoForn BIGINT, @IDScadenzaPagForn BIGINT, @Importo DECIMAL(18,2),
  @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore_PagamentiScadenze SET IDPagamentoForn = @IDPagamentoForn, IDScadenzaPagForn = @IDScadenzaPagForn, Importo = @Importo
  WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_PagamentiScadenze: the row was changed or deleted by another user', 16, 1);
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_PagamentiScadenze WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn;
END
GO
CREATE PROCEDURE uspDelPagamentoScadenzaFornitore @IDPagamentoScadenzaForn BIGINT, @TimeStampCol BINARY(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore_PagamentiScadenze WHERE IDPagamentoScadenzaForn = @IDPagamentoScadenzaForn AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_PagamentiScadenze: the row was changed or deleted by another user', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagForn
  @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoPagamento SMALLINT, @FLDefault BIT, @Nota NVARCHAR(1000),
  @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagForn INT OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore_SchemaPagamento (Codice, Descrizione, CodTipoPagamento, FLDefault, Nota)
  VALUES (@Codice, @Descrizione, @CodTipoPagamento, @FLDefault, @Nota);
  SELECT @IDSchemaPagForn = IDSchemaPagForn, @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamento WHERE IDSchemaPagForn = SCOPE_IDENTITY();
END
GO
CREATE PROCEDURE uspUpdSchemaPagForn
  @IDSchemaPagForn INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoPagamento SMALLINT, @FLDefault BIT, @Nota NVARCHAR(1000),
  @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore_SchemaPagamento SET Codice = @Codice, Descrizione = @Descrizione, CodTipoPagamento = @CodTipoPagamento,
         FLDefault = @FLDefault, Nota = @Nota
  WHERE IDSchemaPagForn = @IDSchemaPagForn AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamento: the row was changed or deleted by another user', 16, 1);
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamento WHERE IDSchemaPagForn = @IDSchemaPagForn;
END
GO
CREATE PROCEDURE uspDelSchemaPagForn @IDSchemaPagForn INT, @TimeStampCol BINARY(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore_SchemaPagamento WHERE IDSchemaPagForn = @IDSchemaPagForn AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamento: the row was changed or deleted by another user', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagRataForn
  @IDSchemaPagForn INT, @Giorni SMALLINT, @Percentuale DECIMAL(5,2), @FLFineMese BIT, @CostoAggVal DECIMAL(18,2), @CostoAggPerc DECIMAL(5,2),
  @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagFornRata INT OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO Fornitore_SchemaPagamento_Rata (IDSchemaPagForn, Giorni, Percentuale, FLFineMese, CostoAggVal, CostoAggPerc)
  VALUES (@IDSchemaPagForn, @Giorni, @Percentuale, @FLFineMese, @CostoAggVal, @CostoAggPerc);
  SELECT @IDSchemaPagFornRata = IDSchemaPagFornRata, @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamento_Rata
  WHERE IDSchemaPagFornRata = SCOPE_IDENTITY();
END
GO
CREATE PROCEDURE uspUpdSchemaPagRataForn
  @IDSchemaPagFornRata INT, @IDSchemaPagForn INT, @Giorni SMALLINT, @Percentuale DECIMAL(5,2), @FLFineMese BIT, @CostoAggVal DECIMAL(18,2),
  @CostoAggPerc DECIMAL(5,2), @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE Fornitore_SchemaPagamento_Rata SET IDSchemaPagForn = @IDSchemaPagForn, Giorni = @Giorni, Percentuale = @Percentuale,
         FLFineMese = @FLFineMese, CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc
  WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamento_Rata: the row was changed or deleted by another user', 16, 1);
  SELECT @TimeStampCol = TimeStampCol FROM Fornitore_SchemaPagamento_Rata WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata;
END
GO
CREATE PROCEDURE uspDelSchemaPagRataForn @IDSchemaPagFornRata INT, @TimeStampCol BINARY(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM Fornitore_SchemaPagamento_Rata WHERE IDSchemaPagFornRata = @IDSchemaPagFornRata AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('Fornitore_SchemaPagamento_Rata: the row was changed or deleted by another user', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagClienteFatt
  @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoPagamento SMALLINT, @IDContoCorrente INT, @FLDefault BIT,
  @FLDefaultEComm BIT, @Nota NVARCHAR(1000), @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagClienteFatt INT OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ClienteFatturazione_SchemaPagamento (Codice, Descrizione, CodTipoPagamento, IDContoCorrente, FLDefault, FLDefaultEComm, Nota)
  VALUES (@Codice, @Descrizione, @CodTipoPagamento, @IDContoCorrente, @FLDefault, @FLDefaultEComm, @Nota);
  SELECT @IDSchemaPagClienteFatt = IDSchemaPagClienteFatt, @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento
  WHERE IDSchemaPagClienteFatt = SCOPE_IDENTITY();
END
GO
CREATE PROCEDURE uspUpdSchemaPagClienteFatt
  @IDSchemaPagClienteFatt INT, @Codice NVARCHAR(20), @Descrizione NVARCHAR(100), @CodTipoPagamento SMALLINT, @IDContoCorrente INT,
  @FLDefault BIT, @FLDefaultEComm BIT, @Nota NVARCHAR(1000), @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ClienteFatturazione_SchemaPagamento SET Codice = @Codice, Descrizione = @Descrizione, CodTipoPagamento = @CodTipoPagamento,
         IDContoCorrente = @IDContoCorrente, FLDefault = @FLDefault, FLDefaultEComm = @FLDefaultEComm, Nota = @Nota
  WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento: the row was changed or deleted by another user', 16, 1);
  SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt;
END
GO
CREATE PROCEDURE uspDelSchemaPagClienteFatt @IDSchemaPagClienteFatt INT, @TimeStampCol BINARY(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ClienteFatturazione_SchemaPagamento WHERE IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento: the row was changed or deleted by another user', 16, 1);
END
GO
CREATE PROCEDURE uspInsSchemaPagRataClienteFatt
  @IDSchemaPagClienteFatt INT, @Giorni SMALLINT, @Percentuale DECIMAL(5,2), @FLFineMese BIT, @CostoAggVal DECIMAL(18,2),
  @CostoAggPerc DECIMAL(5,2), @TimeStampCol BINARY(8) OUTPUT, @IDSchemaPagClienteFattRata INT OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  INSERT INTO ClienteFatturazione_SchemaPagamento_Rata (IDSchemaPagClienteFatt, Giorni, Percentuale, FLFineMese, CostoAggVal, CostoAggPerc)
  VALUES (@IDSchemaPagClienteFatt, @Giorni, @Percentuale, @FLFineMese, @CostoAggVal, @CostoAggPerc);
  SELECT @IDSchemaPagClienteFattRata = IDSchemaPagClienteFattRata, @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento_Rata
  WHERE IDSchemaPagClienteFattRata = SCOPE_IDENTITY();
END
GO
CREATE PROCEDURE uspUpdSchemaPagRataClienteFatt
  @IDSchemaPagClienteFattRata INT, @IDSchemaPagClienteFatt INT, @Giorni SMALLINT, @Percentuale DECIMAL(5,2), @FLFineMese BIT,
  @CostoAggVal DECIMAL(18,2), @CostoAggPerc DECIMAL(5,2), @OriginalTimeStampCol BINARY(8), @TimeStampCol BINARY(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON;
  UPDATE ClienteFatturazione_SchemaPagamento_Rata SET IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt, Giorni = @Giorni,
         Percentuale = @Percentuale, FLFineMese = @FLFineMese, CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc
  WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata AND TimeStampCol = @OriginalTimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento_Rata: the row was changed or deleted by another user', 16, 1);
  SELECT @TimeStampCol = TimeStampCol FROM ClienteFatturazione_SchemaPagamento_Rata WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata;
END
GO
CREATE PROCEDURE uspDelSchemaPagRataClienteFatt @IDSchemaPagClienteFattRata INT, @TimeStampCol BINARY(8)
AS
BEGIN
  SET NOCOUNT ON;
  DELETE FROM ClienteFatturazione_SchemaPagamento_Rata WHERE IDSchemaPagClienteFattRata = @IDSchemaPagClienteFattRata AND TimeStampCol = @TimeStampCol;
  IF @@ROWCOUNT = 0 RAISERROR('ClienteFatturazione_SchemaPagamento_Rata: the row was changed or deleted by another user', 16, 1);
END
GO
