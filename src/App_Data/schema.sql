-- The page's database. Dates that are not set hold 1899-12-30.
CREATE DATABASE IF NOT EXISTS autoprov;
USE autoprov;

CREATE TABLE IF NOT EXISTS autoprov_schemes (
  GUID VARCHAR(64) PRIMARY KEY,
  Description VARCHAR(255) NOT NULL DEFAULT '',
  active BOOLEAN NOT NULL DEFAULT 1,
  validUntil DATE NOT NULL DEFAULT '1899-12-30',
  trialDays INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS autoprov_params (
  scheme VARCHAR(64) NOT NULL,
  Name VARCHAR(255) NOT NULL,
  Value TEXT NOT NULL,
  PRIMARY KEY (scheme, Name)
);

CREATE TABLE IF NOT EXISTS ninja_keys_license (
  LicenseKey VARCHAR(64) PRIMARY KEY,
  LicenseDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ValidUntil DATE NOT NULL DEFAULT '1899-12-30',
  IsActive BOOLEAN NOT NULL DEFAULT 1,
  Deleted BOOLEAN NOT NULL DEFAULT 0,
  LicenseCounter INT NOT NULL DEFAULT 1,
  CustomerNumber VARCHAR(64) NOT NULL DEFAULT '',
  Firstname VARCHAR(255) NOT NULL DEFAULT '',
  Lastname VARCHAR(255) NOT NULL DEFAULT '',
  Company VARCHAR(255) NOT NULL DEFAULT ''
);

-- the phones registered under a key; PhoneStatus 0 is online
CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
  GUID VARCHAR(64) PRIMARY KEY,
  LicenseKey VARCHAR(64) NOT NULL,
  PhoneId VARCHAR(255) NOT NULL,
  PhoneStatus INT NOT NULL DEFAULT 0
);
