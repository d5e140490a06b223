-- MSSQL form of the ticket-number procedure that TicketNumberManager calls
-- ("execute [SYRINEX_GetNextNumber] <year or Null>"); the MySQL form is in ticketsystem.sql.
IF OBJECT_ID('TicketNummern') IS NULL
  CREATE TABLE TicketNummern (Jahr int NOT NULL PRIMARY KEY, Nummer int NOT NULL);
GO
CREATE OR ALTER PROCEDURE SYRINEX_GetNextNumber @Jahr int = NULL
AS
BEGIN
  SET NOCOUNT ON;
  DECLARE @j int = COALESCE(@Jahr, 0);
  DECLARE @n TABLE (Nummer int);
  UPDATE TicketNummern WITH (UPDLOCK, HOLDLOCK) SET Nummer = Nummer + 1 OUTPUT inserted.Nummer INTO @n WHERE Jahr = @j;
  IF NOT EXISTS (SELECT * FROM @n)
    INSERT INTO TicketNummern (Jahr, Nummer) OUTPUT inserted.Nummer INTO @n VALUES (@j, 1);
  SELECT Nummer FROM @n;
END
GO
