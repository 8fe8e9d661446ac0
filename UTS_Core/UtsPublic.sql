-- The remote public database that UTS_Core's UtsDb points at.
CREATE DATABASE IF NOT EXISTS uts_public;
USE uts_public;

-- One row a data service; the update service reports its state here.
CREATE TABLE IF NOT EXISTS DataServiceList (
  DsIndex INT PRIMARY KEY,
  DsVersion VARCHAR(64),
  DsOnline TINYINT NOT NULL DEFAULT 0,
  LastUpdateTime DATETIME,
  DsErrMsg VARCHAR(512)
);

-- The latest published package of each product, fetched from the FTP server.
CREATE TABLE IF NOT EXISTS SwUpdate (
  ProductName VARCHAR(128) PRIMARY KEY,
  LastVersion VARCHAR(64) NOT NULL,
  PackageMd5 CHAR(32) NOT NULL,
  PackageName VARCHAR(255) NOT NULL
);

-- Lines of the services' logs (ApplicationLog.StartSaveLogToDatabase).
CREATE TABLE IF NOT EXISTS AppLog (
  Id BIGINT AUTO_INCREMENT PRIMARY KEY,
  VendorName VARCHAR(128),
  ProductName VARCHAR(128),
  LogTime DATETIME(3) NOT NULL,
  LogType VARCHAR(16) NOT NULL,
  LogText TEXT NOT NULL
);
