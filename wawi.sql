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
