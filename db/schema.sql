-- PledgeAndCollection database, written for PostgreSQL, which stands in for SQL Server here.
-- Tables and views live in the public schema, the application's dbo functions and procedures in dbo.
CREATE SCHEMA dbo;

-- SQL Server built-ins that the application's T-SQL calls.
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp';
CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE sql AS 'SELECT lastval()';
CREATE FUNCTION dateadd(part text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql AS $$
  SELECT d + n * CASE lower(part) WHEN 'yy' THEN interval '1 year' WHEN 'yyyy' THEN interval '1 year'
                                  WHEN 'mm' THEN interval '1 month' WHEN 'm' THEN interval '1 month'
                                  ELSE interval '1 day' END $$;

CREATE TABLE tblCtcPersons (
  PersonID serial PRIMARY KEY, Title varchar(20), FirstName varchar(100), MiddleName varchar(100), LastName varchar(100));
CREATE TABLE tblCtcRoles (
  RoleID serial PRIMARY KEY, PersonID int NOT NULL REFERENCES tblCtcPersons, LoginID int, RoleName varchar(50),
  DisplayName varchar(200), Organisation varchar(200), Designation varchar(100), Department varchar(100),
  Address varchar(400), City varchar(100), State varchar(100), Country varchar(100), PostalCode varchar(20),
  Tel1 varchar(50), Tel2 varchar(50), Fax varchar(50), Mobile varchar(50), Email1 varchar(200), Email2 varchar(200));
CREATE TABLE tblCtcRoleData (ID serial PRIMARY KEY, RoleID int NOT NULL, FieldName varchar(50), FieldData varchar(400));
CREATE TABLE tblCtcRoleTags (RoleID int NOT NULL, Tag varchar(200) NOT NULL, PRIMARY KEY (RoleID, Tag));
CREATE TABLE tblCtcRelationships (ID serial PRIMARY KEY, RoleID_A int NOT NULL, RoleID_B int NOT NULL, Relationship varchar(50));
-- Contact records; an e-mail with Status 'P' waits for the mail server.
CREATE TABLE tblCtcContacts (
  ID serial PRIMARY KEY, CreatedBy int, ContactDate timestamp, FromAddress varchar(200), ToAddress varchar(200),
  BCCAddress varchar(200), Subject varchar(400), Body text, ContactType varchar(20), Direction char(1), RoleID int, Status char(1));
CREATE TABLE tblCtcLookup (LookupCat varchar(50) NOT NULL, LookupKey varchar(100) NOT NULL, Description varchar(400), DispOrder int);
CREATE TABLE tblBPLookup (LookupCat varchar(50) NOT NULL, LookupKey varchar(100) NOT NULL, Description varchar(400), DispOrder int);
CREATE TABLE tblMainLogs (
  ID serial PRIMARY KEY, LogDate timestamp DEFAULT localtimestamp, LogBy int, LogModuleCategory varchar(100), Details text, NotifySeverityLvl int);
-- Column metadata per module and table (BizCubeMain); a column with no UpdateDBType is read-only.
CREATE TABLE tblMainModuleCols (
  Module varchar(50) NOT NULL, TableName varchar(50) NOT NULL, DBColName varchar(100) NOT NULL, DisplayName varchar(100),
  DispOrder int, UpdateDBType varchar(20), IsKey boolean NOT NULL DEFAULT false);

-- Pledges and the collections made against them, told apart by Type.
CREATE TABLE tblCtcPledges (
  ID serial PRIMARY KEY, Type varchar(20) NOT NULL, CreatedDate timestamp, Fund varchar(100), FromDate timestamp, ToDate timestamp,
  PersonID int, PledgeID varchar(50), CollectionID varchar(50), Category varchar(50), HeadCount int, Amount numeric(18,2),
  Remarks varchar(1000), anStatement boolean NOT NULL DEFAULT false, Status varchar(50), chequeNo varchar(50),
  ModifiedBy int, ModifiedDate timestamp);

-- A pledge saved without a PledgeID gets 'P' and its ID; every collection gets CollectionID 'C' and its ID.
CREATE FUNCTION trgCtcPledgesIDs() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
  IF NEW.Type = 'Pledge' AND coalesce(NEW.PledgeID, '') = '' THEN NEW.PledgeID := 'P' || NEW.ID; END IF;
  IF NEW.Type = 'Collection' THEN NEW.CollectionID := 'C' || NEW.ID; END IF;
  RETURN NEW;
END $$;
CREATE TRIGGER trgCtcPledgesIDs BEFORE INSERT ON tblCtcPledges FOR EACH ROW EXECUTE FUNCTION trgCtcPledgesIDs();

-- Collections keyed in on the batch input page, one set of rows per login, until they are processed.
CREATE TABLE tblPNCCollectionBatchInput (
  RowID serial PRIMARY KEY, InputByLoginID int NOT NULL, PledgeID varchar(50), CollectionDate timestamp, HeadCount int,
  ChequeNo varchar(50), Amount numeric(18,2), Remarks varchar(1000));

CREATE VIEW vwCtcPRoles AS
  SELECT r.*, p.Title, p.FirstName, p.MiddleName, p.LastName FROM tblCtcRoles r JOIN tblCtcPersons p ON p.PersonID = r.PersonID;

CREATE VIEW vwCtcPledges AS
  SELECT pl.ID AS PHID, pl.ID, pl.PledgeID, pl.Fund, pl.FromDate, pl.ToDate, pl.Category, pl.HeadCount, pl.Amount, pl.Remarks,
         pl.Status, pl.anStatement, pl.PersonID, r.RoleID, r.DisplayName, r.Tel1, r.Tel2, r.Mobile, r.Email1, r.Email2, rd.FieldData AS NRIC
  FROM tblCtcPledges pl
  LEFT JOIN tblCtcRoles r ON r.PersonID = pl.PersonID AND r.Organisation IS NULL
  LEFT JOIN tblCtcRoleData rd ON rd.RoleID = r.RoleID AND rd.FieldName = 'NRIC'
  WHERE pl.Type = 'Pledge';

CREATE VIEW vwPNCCollBatchInput AS
  SELECT b.RowID, b.InputByLoginID, b.PledgeID, r.DisplayName, p.Fund, b.CollectionDate, b.HeadCount, b.ChequeNo, b.Amount, b.Remarks
  FROM tblPNCCollectionBatchInput b
  LEFT JOIN tblCtcPledges p ON p.Type = 'Pledge' AND p.PledgeID = b.PledgeID
  LEFT JOIN tblCtcRoles r ON r.PersonID = p.PersonID AND r.Organisation IS NULL;

CREATE FUNCTION dbo.fnPC_isPledgeIDExist(pPledgeID text) RETURNS int LANGUAGE sql AS $$
  SELECT CASE WHEN EXISTS (SELECT 1 FROM tblCtcPledges WHERE Type = 'Pledge' AND PledgeID = pPledgeID) THEN 1 ELSE 0 END $$;

CREATE FUNCTION dbo.tfMain_GenNumberList(pFrom int, pTo int) RETURNS TABLE (Num int) LANGUAGE sql AS
  'SELECT generate_series(pFrom, pTo)';

-- Stores one cell of a batch input row of the login, after checking it.
CREATE FUNCTION dbo.spPNC_UpdateCollInput(pRowID int, pFieldName text, v text, pLoginID int,
    OUT Success boolean, OUT RefreshRowID int, OUT ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE f text := lower(pFieldName);
BEGIN
  Success := false; ReturnMsg := ''; v := NULLIF(v, '');
  IF NOT EXISTS (SELECT 1 FROM tblPNCCollectionBatchInput WHERE RowID = pRowID AND InputByLoginID = pLoginID) THEN
    ReturnMsg := 'Row ' || pRowID || ' is not an input row of this login'; RETURN;
  END IF;
  RefreshRowID := pRowID;
  BEGIN
    IF f = 'pledgeid' THEN
      IF v IS NOT NULL AND NOT EXISTS (SELECT 1 FROM tblCtcPledges WHERE Type = 'Pledge' AND PledgeID = v) THEN
        ReturnMsg := 'Pledge ID ' || v || ' not found'; RETURN;
      END IF;
      UPDATE tblPNCCollectionBatchInput SET PledgeID = v WHERE RowID = pRowID;
    ELSIF f = 'collectiondate' THEN UPDATE tblPNCCollectionBatchInput SET CollectionDate = v::timestamp WHERE RowID = pRowID;
    ELSIF f = 'headcount' THEN UPDATE tblPNCCollectionBatchInput SET HeadCount = v::int WHERE RowID = pRowID;
    ELSIF f = 'amount' THEN UPDATE tblPNCCollectionBatchInput SET Amount = v::numeric WHERE RowID = pRowID;
    ELSIF f = 'chequeno' THEN UPDATE tblPNCCollectionBatchInput SET ChequeNo = v WHERE RowID = pRowID;
    ELSIF f = 'remarks' THEN UPDATE tblPNCCollectionBatchInput SET Remarks = v WHERE RowID = pRowID;
    ELSE ReturnMsg := pFieldName || ' cannot be changed'; RETURN;
    END IF;
  EXCEPTION WHEN data_exception THEN
    ReturnMsg := '''' || v || ''' is not a valid ' || pFieldName; RETURN;
  END;
  Success := true;
END $$;

-- The same for a number, which the caller passes unquoted.
CREATE FUNCTION dbo.spPNC_UpdateCollInput(pRowID int, pFieldName text, v numeric, pLoginID int,
    OUT Success boolean, OUT RefreshRowID int, OUT ReturnMsg text) LANGUAGE sql AS
  'SELECT * FROM dbo.spPNC_UpdateCollInput(pRowID, pFieldName, v::text, pLoginID)';

-- Turns every complete row of the login (known pledge, collection date, amount) into a collection.
CREATE FUNCTION dbo.spPNC_ProcessCollInput(pLoginID int, OUT RowsProcessed int, OUT ReturnMsg text) LANGUAGE plpgsql AS $$
DECLARE r record; Skipped int := 0;
BEGIN
  RowsProcessed := 0;
  FOR r IN SELECT b.*, p.Fund, p.PersonID FROM tblPNCCollectionBatchInput b
           LEFT JOIN tblCtcPledges p ON p.Type = 'Pledge' AND p.PledgeID = b.PledgeID
           WHERE b.InputByLoginID = pLoginID ORDER BY b.RowID LOOP
    CONTINUE WHEN coalesce(r.PledgeID, r.ChequeNo, r.Remarks) IS NULL AND coalesce(r.CollectionDate::text, r.HeadCount::text, r.Amount::text) IS NULL;
    IF r.PersonID IS NULL OR r.CollectionDate IS NULL OR r.Amount IS NULL THEN Skipped := Skipped + 1; CONTINUE; END IF;
    INSERT INTO tblCtcPledges (PledgeID, Type, CreatedDate, Fund, FromDate, PersonID, HeadCount, chequeNo, Amount, Remarks)
      VALUES (r.PledgeID, 'Collection', localtimestamp, r.Fund, r.CollectionDate, r.PersonID, r.HeadCount, r.ChequeNo, r.Amount, r.Remarks);
    DELETE FROM tblPNCCollectionBatchInput WHERE RowID = r.RowID;
    RowsProcessed := RowsProcessed + 1;
  END LOOP;
  IF Skipped > 0 THEN ReturnMsg := Skipped || ' incomplete row(s) skipped; a row needs a known pledge ID, a collection date and an amount'; END IF;
END $$;
