-- Brings a database made before 1.3.1 up to the tables script; each step checks first, so it
-- changes nothing on a database the current scripts created.
IF OBJECT_ID('dbo.app_lbl_gen', 'U') IS NULL
  CREATE TABLE dbo.app_lbl_gen (Code varchar(30) NOT NULL PRIMARY KEY, Label nvarchar(100) NULL)
IF COL_LENGTH('dbo.pro_cur', 'OrphanOrder') IS NULL
  ALTER TABLE dbo.pro_cur ADD OrphanOrder bit NULL
IF COL_LENGTH('dbo.pro_cur', 'StockOrderX') IS NULL
  ALTER TABLE dbo.pro_cur ADD StockOrderX int NULL
GO
IF NOT EXISTS (SELECT 1 FROM dbo.app_lbl_gen WHERE Code = 'NF')
  INSERT dbo.app_lbl_gen (Code, Label) VALUES ('NF', N'-')
GO
