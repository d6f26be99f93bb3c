-- The wawi database of ../../wawi.sql in PostgreSQL's form, for the stand-in for SQL Server.
-- tinyint becomes smallint kept to 0-255; a procedure with a result row becomes a function.
CREATE SCHEMA dbo;

CREATE TABLE dbo.lagerstand (
    artnr int NOT NULL,
    lagnr smallint NOT NULL CHECK (lagnr BETWEEN 0 AND 255),
    menge int NOT NULL,
    PRIMARY KEY (artnr, lagnr)
);

CREATE FUNCTION dbo.sp_lagerbuchung_select(artikel int, lager smallint, stk int) RETURNS int AS $$
BEGIN
    UPDATE dbo.lagerstand SET menge = menge + stk WHERE artnr = artikel AND lagnr = lager;
    IF FOUND THEN
        RETURN 1;
    END IF;
    INSERT INTO dbo.lagerstand (artnr, lagnr, menge) VALUES (artikel, lager, stk);
    RETURN 2;
END $$ LANGUAGE plpgsql;

CREATE PROCEDURE dbo.sp_lagerbuchung_aufruf(artikel int, lager smallint, stk int, INOUT ok int) AS $$
BEGIN
    ok := dbo.sp_lagerbuchung_select(artikel, lager, stk);
END $$ LANGUAGE plpgsql;
