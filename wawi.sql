-- The database wawi for SQL Server 2017.
CREATE DATABASE wawi;
GO
USE wawi;
GO

CREATE TABLE dbo.lagerstand (
    artnr int NOT NULL,
    lagnr tinyint NOT NULL,
    menge int NOT NULL,
    CONSTRAINT pk_lagerstand PRIMARY KEY (artnr, lagnr)
);
GO

-- Uploaded files; the CLR trigger uploads_ins of 004_part watches this table.
CREATE TABLE dbo.uploads (
    id int IDENTITY CONSTRAINT pk_uploads PRIMARY KEY,
    datei nvarchar(255) NOT NULL,
    kunde int NOT NULL,
    bemerkung nvarchar(255) NULL
);
GO

-- Returns one row of one column: 1 after an update, 2 after an insert.
CREATE PROCEDURE dbo.sp_lagerbuchung_select @artikel int, @lager tinyint, @stk int
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;
    IF @@ROWCOUNT > 0
        SELECT 1;
    ELSE
    BEGIN
        INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);
        SELECT 2;
    END
END;
GO

-- The same booking; @ok receives 1 after an update, 2 after an insert.
CREATE PROCEDURE dbo.sp_lagerbuchung_aufruf @artikel int, @lager tinyint, @stk int, @ok int OUTPUT
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE dbo.lagerstand SET menge = menge + @stk WHERE artnr = @artikel AND lagnr = @lager;
    IF @@ROWCOUNT > 0
        SET @ok = 1;
    ELSE
    BEGIN
        INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (@artikel, @lager, @stk);
        SET @ok = 2;
    END
END;
GO

-- CLR routines: SQL Server 2017 loads the net48 builds of 003_part and 004_part from the server's disk. Under
-- "clr strict security" an unsigned assembly needs a trustworthy database.
EXEC sp_configure 'clr enabled', 1;
RECONFIGURE;
GO
ALTER DATABASE wawi SET TRUSTWORTHY ON;
GO
CREATE ASSEMBLY [003_part] FROM 'C:\wawi\003_part\src\bin\Release\net48\003_part.dll' WITH PERMISSION_SET = SAFE;
GO
CREATE PROCEDURE dbo.sp_lagerbuchung_clr_output @artikel int, @lager tinyint, @stk int, @anzahl int OUTPUT
AS EXTERNAL NAME [003_part].[StoredProcedures].sp_lagerbuchung_clr_output;
GO
CREATE PROCEDURE dbo.sp_lagerbuchung_clr_select @artikel int, @lager tinyint, @stk int
AS EXTERNAL NAME [003_part].[StoredProcedures].sp_lagerbuchung_clr_select;
GO
CREATE PROCEDURE dbo.sp_lagerbuchung_clr_return @artikel int, @lager tinyint, @stk int
AS EXTERNAL NAME [003_part].[StoredProcedures].sp_lagerbuchung_clr_return;
GO
CREATE PROCEDURE dbo.sp_lagerbuchung_clr_print @artikel int, @lager tinyint, @stk int
AS EXTERNAL NAME [003_part].[StoredProcedures].sp_lagerbuchung_clr_print;
GO
CREATE PROCEDURE dbo.sp_lagerbuchung_clr_kombi @artikel int, @lager tinyint, @stk int, @anzahl int OUTPUT, @zeilenausgabe bit
AS EXTERNAL NAME [003_part].[StoredProcedures].sp_lagerbuchung_clr_kombi;
GO
CREATE FUNCTION dbo.hallo() RETURNS nvarchar(4000)
AS EXTERNAL NAME [003_part].[UserDefinedFunctions].hallo;
GO
CREATE FUNCTION dbo.fn_neg_zahl(@sql_wert nvarchar(4000)) RETURNS money
AS EXTERNAL NAME [003_part].[UserDefinedFunctions].fn_neg_zahl;
GO
CREATE FUNCTION dbo.fn_mail_ok(@email nvarchar(4000)) RETURNS bit
AS EXTERNAL NAME [003_part].[UserDefinedFunctions].fn_mail_ok;
GO
CREATE AGGREGATE dbo.fn_liste(@value nvarchar(4000)) RETURNS nvarchar(4000)
EXTERNAL NAME [003_part].[fn_liste];
GO
CREATE ASSEMBLY [004_part] FROM 'C:\wawi\004_part\src\bin\Release\net48\004_part.dll' WITH PERMISSION_SET = EXTERNAL_ACCESS;
GO
CREATE PROCEDURE dbo.sp_ordnerinhalt @pfad nvarchar(4000)
AS EXTERNAL NAME [004_part].[StoredProcedures].sp_ordnerinhalt;
GO
CREATE PROCEDURE dbo.sp_ordnerinhalt2 @pfad nvarchar(4000)
AS EXTERNAL NAME [004_part].[StoredProcedures].sp_ordnerinhalt2;
GO
CREATE PROCEDURE dbo.sp_ordnerinhalt3 @pfad nvarchar(4000), @dateien bit, @ordner bit
AS EXTERNAL NAME [004_part].[StoredProcedures].sp_ordnerinhalt3;
GO
CREATE TRIGGER uploads_ins ON dbo.uploads FOR INSERT, UPDATE, DELETE
AS EXTERNAL NAME [004_part].[Triggers].uploads_ins;
GO
