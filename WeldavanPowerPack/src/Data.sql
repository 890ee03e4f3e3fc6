-- The template data file Data.Mdb (a SQLite database; the build makes it from this text).
-- DataUtil copies it beside each company file and brings older copies up to it; raise the
-- version whenever this schema changes.
CREATE TABLE TableVersion (Version TEXT(50) NOT NULL);
INSERT INTO TableVersion (Version) VALUES ('1.0');

-- A customer's price list: QuickBooks customer and item ListIDs.
CREATE TABLE CustomerProducts (
  ID            INTEGER PRIMARY KEY AUTOINCREMENT,
  CustomerID    TEXT(50) NOT NULL,
  ProductID     TEXT(50) NOT NULL,
  Price         DOUBLE   NOT NULL DEFAULT 0,
  LastPurchased DATETIME NULL);
CREATE INDEX IX_CustomerProducts_CustomerID ON CustomerProducts (CustomerID);

-- A customer's extra addresses.
CREATE TABLE CustomerAddresses (
  ID         INTEGER PRIMARY KEY AUTOINCREMENT,
  CustomerID TEXT(50) NOT NULL,
  Address1 TEXT(255), Address2 TEXT(255), Address3 TEXT(255), Address4 TEXT(255),
  City TEXT(255), State TEXT(255), PostalCode TEXT(255), Country TEXT(255),
  IsDefault  BIT NOT NULL DEFAULT 0);
CREATE INDEX IX_CustomerAddresses_CustomerID ON CustomerAddresses (CustomerID);

-- Saved queries, run by name with ? parameters in the order the callers add them.
CREATE TABLE _Procedures (Name TEXT(64) NOT NULL PRIMARY KEY COLLATE NOCASE, CommandText TEXT NOT NULL);
INSERT INTO _Procedures (Name, CommandText) VALUES
('GetCustomerProducts', 'SELECT ProductID, Price, ID, LastPurchased FROM CustomerProducts WHERE CustomerID = ?'),
('AddCustomerProduct', 'INSERT INTO CustomerProducts (CustomerID, ProductID, Price, LastPurchased) VALUES (?, ?, ?, ?)'),
('deleteCustomerProduct', 'DELETE FROM CustomerProducts WHERE ID = ?'),
('GetCustomerAddresses', 'SELECT ID, Address1, Address2, Address3, Address4, City, State, PostalCode, Country, IsDefault FROM CustomerAddresses WHERE CustomerID = ?'),
('addcustomerAddress', 'INSERT INTO CustomerAddresses (CustomerID, Address1, Address2, Address3, Address4, City, State, PostalCode, Country, IsDefault) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)'),
-- The address key comes first, so it is read through p.
('updateCustomerAddress', 'WITH p(ID) AS (SELECT ?) UPDATE CustomerAddresses SET CustomerID = ?, Address1 = ?, Address2 = ?, Address3 = ?, Address4 = ?, City = ?, State = ?, PostalCode = ?, Country = ?, IsDefault = ? WHERE ID = (SELECT ID FROM p)'),
('deleteCustomerAddress', 'DELETE FROM CustomerAddresses WHERE ID = ?');
