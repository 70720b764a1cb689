-- The contacts database that ucMYOBConnection reads and writes (SQL Server).
-- Company types are looked up by the control and never created, so they are seeded here.

CREATE TABLE xConfigurations (
    ConfigurationID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ConfigurationKey varchar(50) NOT NULL,
    ConfigurationValue varchar(255) NULL
);

CREATE TABLE xAddressTypes (
    AddressTypeID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AddressTypeName varchar(50) NULL,
    AddressTypeShow bit NULL
);

CREATE TABLE xCompanyTypes (
    CompanyTypeID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyTypeName varchar(50) NULL
);

CREATE TABLE xCompanies (
    CompanyID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyCode varchar(50) NULL,
    CompanyName varchar(50) NULL,
    CompanyABN varchar(50) NULL,
    CompanyDate datetime NULL,
    CompanyIsActive bit NULL,
    CompanyNote varchar(50) NULL,
    CompanyTypeID bigint NULL,
    CompanyWebsite varchar(50) NULL
);

CREATE TABLE xStates (
    StateID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    StateName varchar(50) NULL
);

CREATE TABLE xPostcodes (
    PostcodeID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PostcodeNumber varchar(50) NULL
);

CREATE TABLE xSuburbs (
    SuburbID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SuburbName varchar(50) NULL
);

CREATE TABLE xCountries (
    CountryID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CountryName varchar(50) NULL,
    CountryCode varchar(50) NULL
);

CREATE TABLE xAddresses (
    AddressID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AddressLine1 varchar(50) NULL,
    AddressLine2 varchar(50) NULL,
    SuburbID bigint NULL,
    StateID bigint NULL,
    AddressTypeID bigint NULL,
    PostcodeID bigint NULL,
    CountryID bigint NULL,
    CompanyID bigint NULL
);

CREATE TABLE xSalutation (
    SalutationID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SalutationName varchar(50) NULL
);

CREATE TABLE xDepartment (
    DepartmentID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DepartmentCode varchar(50) NULL,
    DepartmentName varchar(50) NULL
);

CREATE TABLE xContacts (
    ContactID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactCode varchar(50) NULL,
    ContactPosition varchar(50) NULL,
    ContactFirstName varchar(50) NULL,
    ContactLastName varchar(50) NULL,
    ContactInitials varchar(50) NULL,
    ContactPhone1 varchar(50) NULL,
    ContactPhone2 varchar(50) NULL,
    ContactMobile varchar(50) NULL,
    ContactFax varchar(50) NULL,
    ContactEmail varchar(50) NULL,
    ContactNote varchar(50) NULL,
    ContactIsActive bit NULL,
    SalutationID bigint NULL,
    CompanyID bigint NULL,
    DepartmentID bigint NULL,
    ContactIsEmployee bit NULL
);

INSERT INTO xCompanyTypes (CompanyTypeName) VALUES ('Customer');
INSERT INTO xCompanyTypes (CompanyTypeName) VALUES ('Supplier');
INSERT INTO xCompanyTypes (CompanyTypeName) VALUES ('Internal');
