-- Company-file stand-in: an SQLite database with the tables and columns of the accounting package's
-- company file that the control reads, and a few sample cards. The package gives empty strings, not
-- NULLs. Make one with: sqlite3 company.db < stubs/CompanyFile.sql
CREATE TABLE Customers (CardRecordID integer, CardIdentification varchar(50), Name varchar(50), ABN varchar(50), IsIndividual varchar(1), IsInactive varchar(1));
CREATE TABLE Suppliers (CardRecordID integer, CardIdentification varchar(50), Name varchar(50), ABN varchar(50), IsIndividual varchar(1), IsInactive varchar(1));
CREATE TABLE Employees (CardIdentification varchar(50), FirstName varchar(50), LastName varchar(50), Gender varchar(1), IsIndividual varchar(1), IsInactive varchar(1));
CREATE TABLE Address (CardRecordID integer, Street varchar(255), StreetLine1 varchar(255), City varchar(50), State varchar(50), Postcode varchar(50), Country varchar(50));

INSERT INTO Customers VALUES (1, 'CUS001', 'Harbour Traders Pty Ltd', '51 824 753 556', 'N', 'N');
INSERT INTO Customers VALUES (2, 'CUS002', 'Blue Gum Cafe', '12 004 044 937', 'N', 'N');
INSERT INTO Customers VALUES (3, 'CUS003', 'Old Mill Bakery', '33 102 417 032', 'N', 'Y');

INSERT INTO Suppliers VALUES (4, 'SUP001', 'Southern Paper Co', '68 001 234 567', 'N', 'N');
INSERT INTO Suppliers VALUES (5, 'SUP002', 'Harbour Traders Pty Ltd', '51 824 753 556', 'N', 'N');
INSERT INTO Suppliers VALUES (6, 'SUP003', 'Jane Citizen', '', 'Y', 'N');

INSERT INTO Employees VALUES ('EMP001', 'John', 'Smith', 'M', 'Y', 'N');
INSERT INTO Employees VALUES ('EMP002', 'Mary', 'Jones', 'F', 'Y', 'N');
INSERT INTO Employees VALUES ('EMP003', 'Peter', 'Brown', 'M', 'Y', 'Y');

INSERT INTO Address VALUES (1, '12 Wharf St', 'Level 2', 'Sydney', 'NSW', '2000', 'Australia');
INSERT INTO Address VALUES (3, '4 Mill Rd', '', 'Ballarat', 'VIC', '3350', 'Australia');
INSERT INTO Address VALUES (4, '8 Collins St', '', 'Melbourne', 'VIC', '3000', 'Australia');
INSERT INTO Address VALUES (5, '12 Wharf St', 'Level 2', 'Sydney', 'NSW', '2000', 'Australia');
