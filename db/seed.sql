-- The plain rows the pages need: lookups, the sign-up URL, the staff login (LoginID 1, as web.config
-- says) with its person and role, and the batch input's column metadata.
INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description, DispOrder) VALUES
  ('pledgeFund', 'Building Fund', 'Building Fund', 1), ('pledgeFund', 'Mission Fund', 'Mission Fund', 2),
  ('collectionFund', 'Building Fund', 'Building Fund', 1), ('collectionFund', 'Mission Fund', 'Mission Fund', 2),
  ('collectionFund', 'General Fund', 'General Fund', 3),
  ('pledgeStatus', 'Active', 'Active', 1), ('pledgeStatus', 'Completed', 'Completed', 2),
  ('pledgeStatus', 'Cancelled', 'Cancelled', 3),
  ('collectionStatus', 'Received', 'Received', 1), ('collectionStatus', 'Returned', 'Returned', 2),
  ('AppSettings', 'SignupURL', 'https://www.example.org/Signup.aspx', 0);

INSERT INTO tblCtcPersons (Title, FirstName, LastName) VALUES ('Ms', 'Office', 'Staff');
INSERT INTO tblCtcRoles (PersonID, LoginID, RoleName, DisplayName, Email1) VALUES (1, 1, 'Default', 'Staff Office', 'office@example.org');

INSERT INTO tblMainModuleCols (Module, TableName, DBColName, DisplayName, DispOrder, UpdateDBType, IsKey) VALUES
  ('Coll', 'Input', 'RowID', 'Row', 1, NULL, true), ('Coll', 'Input', 'PledgeID', 'Pledge ID', 2, 'string', false),
  ('Coll', 'Input', 'DisplayName', 'Name', 3, NULL, false), ('Coll', 'Input', 'Fund', 'Fund', 4, NULL, false),
  ('Coll', 'Input', 'CollectionDate', 'Collection Date', 5, 'date', false), ('Coll', 'Input', 'HeadCount', 'Head Count', 6, 'numeric', false),
  ('Coll', 'Input', 'ChequeNo', 'Cheque No', 7, 'string', false), ('Coll', 'Input', 'Amount', 'Amount', 8, 'numeric', false),
  ('Coll', 'Input', 'Remarks', 'Remarks', 9, 'unicode', false);
