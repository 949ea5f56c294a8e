-- The tables the licence-calculation module and Queries2 read and write (MariaDB).
-- Safe to run again: it creates only what is missing.

CREATE TABLE IF NOT EXISTS license_calculation_external_scheme_definitions (
  GUID VARCHAR(32) PRIMARY KEY,
  CustomerGUID VARCHAR(32) NOT NULL,
  CustomerDesc VARCHAR(255) NOT NULL DEFAULT '',
  SchemeGUID VARCHAR(32) NOT NULL,
  SchemeDesc VARCHAR(255) NOT NULL DEFAULT '',
  IsLite TINYINT(1) NOT NULL DEFAULT 0,
  LicenseLevelOfProduct VARCHAR(64) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS ninja_poll_incoming_month_distinct (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  SchemeGUID VARCHAR(32) NOT NULL,
  LICID VARCHAR(255) NOT NULL,
  IsLite TINYINT(1) NOT NULL DEFAULT 0,
  LicenseLevelOfProduct VARCHAR(64) NOT NULL DEFAULT '',
  CreatedDate DATETIME NOT NULL,
  CreatedDateYear INT NOT NULL,
  CreatedDateMonth INT NOT NULL
);

CREATE TABLE IF NOT EXISTS license_calculation_calranex_pdf (
  GUID VARCHAR(32) PRIMARY KEY,
  SchemeGUID VARCHAR(32) NOT NULL,
  LicenseLevelOfProduct VARCHAR(64) NOT NULL DEFAULT '',
  CalculationMonth DATE NOT NULL,
  PDF LONGBLOB
);

CREATE TABLE IF NOT EXISTS license_calculation_pdf_temp (
  GUID VARCHAR(32) PRIMARY KEY,
  PDF LONGBLOB,
  SchemeGUID VARCHAR(32) NOT NULL,
  IsLite TINYINT(1) NOT NULL DEFAULT 0,
  LicenseLevelOfProduct VARCHAR(64) NOT NULL DEFAULT '',
  CreatedDate DATE NOT NULL,
  RoboTimeStamp DATETIME
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  CustomerGUID VARCHAR(32) NOT NULL,
  SchemeGUID VARCHAR(32) NOT NULL,
  InvoiceNumber VARCHAR(64) NOT NULL DEFAULT '',
  CustomerNumber VARCHAR(64) NOT NULL DEFAULT '',
  LicenseKey VARCHAR(255) NOT NULL,
  LicenseDate DATETIME NOT NULL DEFAULT '1899-12-31',
  DeletedDate DATETIME NOT NULL DEFAULT '1899-12-31',
  Billing TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS ninja_keys_request_license_history (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  CustomerGUID VARCHAR(32) NOT NULL,
  SchemeGUID VARCHAR(32) NOT NULL,
  RequestType INT NOT NULL, -- 0 Licence_add, 1 Licence_modify, 2 Licence_remove
  InvoiceNumber VARCHAR(64) NOT NULL DEFAULT '',
  CustomerNumber VARCHAR(64) NOT NULL DEFAULT '',
  LicenseKey VARCHAR(255) NOT NULL,
  Quantity INT NOT NULL DEFAULT 0,
  DateOfTermination DATETIME NOT NULL DEFAULT '1899-12-31',
  CreatedDate DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS ninja_keys_request_license_calculation (
  GUID VARCHAR(32) PRIMARY KEY,
  customerGUID VARCHAR(32) NOT NULL,
  schemeGUID VARCHAR(32) NOT NULL,
  InvoiceNumber VARCHAR(64),
  CustomerNumber VARCHAR(64),
  LicenseKey VARCHAR(255),
  UnitPrice DOUBLE,
  Quantity INT,
  CalculationDays INT,
  CalculationMonth DATE NOT NULL,
  LicenceDate DATETIME,
  DeletedDate DATETIME,
  Billing TINYINT(1)
);

CREATE TABLE IF NOT EXISTS ninja_keys_request_license_calculation_hardcopy (
  GUID VARCHAR(32) PRIMARY KEY,
  CustomerGUID VARCHAR(32) NOT NULL,
  SchemeGUID VARCHAR(32) NOT NULL,
  CalculationMonth DATE NOT NULL,
  PDF LONGBLOB
);

CREATE TABLE IF NOT EXISTS Params (
  GUID VARCHAR(32) PRIMARY KEY,
  SchemeGUID VARCHAR(32) NOT NULL DEFAULT '',
  active INT NOT NULL DEFAULT 0,
  paramsType INT NOT NULL DEFAULT 0,
  lcid VARCHAR(16) NOT NULL DEFAULT '',
  params TEXT NOT NULL DEFAULT '',
  params_enc TEXT NOT NULL DEFAULT '',
  messageType INT NOT NULL DEFAULT 0,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Messages (
  GUID VARCHAR(32) PRIMARY KEY,
  active INT NOT NULL DEFAULT 0,
  messageType INT NOT NULL DEFAULT 0,
  LCID VARCHAR(16) NOT NULL DEFAULT '',
  messageId INT NOT NULL DEFAULT 0,
  messageXML TEXT,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Forms (
  GUID VARCHAR(32) PRIMARY KEY,
  isActive INT NOT NULL DEFAULT 0,
  formType INT NOT NULL DEFAULT 0,
  description VARCHAR(255) NOT NULL DEFAULT '',
  content TEXT,
  width INT NOT NULL DEFAULT 0,
  height INT NOT NULL DEFAULT 0,
  positioning INT NOT NULL DEFAULT 0,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Logs (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  schemeGUID VARCHAR(32) NOT NULL DEFAULT '',
  accountGUID VARCHAR(32) NOT NULL DEFAULT '',
  reqLIC VARCHAR(255) NOT NULL DEFAULT '',
  reqLCID VARCHAR(16) NOT NULL DEFAULT '',
  LicenseKey VARCHAR(255) NOT NULL DEFAULT '',
  VersionID VARCHAR(64) NOT NULL DEFAULT '',
  WindowsUser VARCHAR(255) NOT NULL DEFAULT '',
  LocalIP VARCHAR(64) NOT NULL DEFAULT '',
  reqDisplayName VARCHAR(255) NOT NULL DEFAULT '',
  reqUsername VARCHAR(255) NOT NULL DEFAULT '',
  reqAuthUsername VARCHAR(255) NOT NULL DEFAULT '',
  reqPassword VARCHAR(255) NOT NULL DEFAULT '',
  reqIntUsername VARCHAR(255) NOT NULL DEFAULT '',
  reqIntPassword VARCHAR(255) NOT NULL DEFAULT '',
  errorIndex INT NOT NULL DEFAULT 0,
  CreatedDate DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS Schemes (
  GUID VARCHAR(32) PRIMARY KEY,
  Description VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS EnumeratedMessages (
  GUID VARCHAR(32) PRIMARY KEY,
  Message TEXT,
  Width INT, Height INT, Modal INT, FadeInMS INT, FormBorder INT, Position INT, TopMost INT
);

CREATE TABLE IF NOT EXISTS PollMessages (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  SchemeGUID VARCHAR(32) NOT NULL DEFAULT '',
  GroupGUID VARCHAR(32) NOT NULL DEFAULT '',
  AccountGUID VARCHAR(32) NOT NULL DEFAULT '',
  MessageEditorGUID VARCHAR(32) NOT NULL DEFAULT '',
  CreatedDate DATETIME NOT NULL
);

-- The Calranex scheme definitions, as in App_Data/extern_scheme_definitions.xml.
INSERT IGNORE INTO license_calculation_external_scheme_definitions VALUES
  ('3b8e1f0a6c2d4e5f9a7b1c3d5e7f9a01', 'c0ffee00c0ffee00c0ffee00c0ffee01', 'Calranex', 'e9a06be042034f458c57b45e3be4ec9d', 'Calranex Webex lite', 1, ''),
  ('3b8e1f0a6c2d4e5f9a7b1c3d5e7f9a02', 'c0ffee00c0ffee00c0ffee00c0ffee01', 'Calranex', '52d6b4a076e845b8b87154542a5de815', 'Calranex Webex basic', 0, 'Calranex_Webex_Basic'),
  ('3b8e1f0a6c2d4e5f9a7b1c3d5e7f9a03', 'c0ffee00c0ffee00c0ffee00c0ffee01', 'Calranex', '52d6b4a076e845b8b87154542a5de815', 'Calranex Webex trial', 0, 'Calranex_Webex_Trial');
