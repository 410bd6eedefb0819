-- The tables of the KDS Setting page (MariaDB). Loaded by run.sh; existing tables and their data are kept.

-- Shops.
CREATE TABLE IF NOT EXISTS ProductLevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelCode VARCHAR(50) NOT NULL,
  ProductLevelName VARCHAR(200) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ProductGroup (
  ProductGroupID INT NOT NULL PRIMARY KEY,
  ProductGroupCode VARCHAR(50) NOT NULL,
  ProductGroupName VARCHAR(200) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

-- The product groups that each shop sells.
CREATE TABLE IF NOT EXISTS ProductGroupShop (
  ProductGroupID INT NOT NULL,
  ProductLevelID INT NOT NULL,
  PRIMARY KEY (ProductGroupID, ProductLevelID)
);

CREATE TABLE IF NOT EXISTS ProductDept (
  ProductDeptID INT NOT NULL PRIMARY KEY,
  ProductGroupID INT NOT NULL,
  ProductDeptCode VARCHAR(50) NOT NULL,
  ProductDeptName VARCHAR(200) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Product (
  ProductID INT NOT NULL PRIMARY KEY,
  ProductDeptID INT NOT NULL,
  ProductCode VARCHAR(50) NOT NULL,
  ProductName VARCHAR(200) NOT NULL,
  Deleted TINYINT NOT NULL DEFAULT 0
);

-- The kitchen display computers.
CREATE TABLE IF NOT EXISTS KDSComputer (
  KDSID INT NOT NULL PRIMARY KEY,
  ComputerName VARCHAR(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS Printer (
  PrinterID INT NOT NULL PRIMARY KEY,
  PrinterName VARCHAR(100) NOT NULL
);

-- For each shop and product, the KDS and printer of each step (1 to 8), and the summary: step 100 with a KDS,
-- 99 without (KDSID 0). PrinterID -1: no printer.
CREATE TABLE IF NOT EXISTS KDSProductSetting (
  ProductID INT NOT NULL,
  ShopID INT NOT NULL,
  KDSStep INT NOT NULL,
  KDSID INT NOT NULL,
  PrinterID INT NOT NULL DEFAULT -1,
  DelayMinute INT NOT NULL DEFAULT 0,
  WarningTime INT NOT NULL DEFAULT 5,
  CriticalTime INT NOT NULL DEFAULT 15,
  KDSComment VARCHAR(255) NOT NULL DEFAULT '',
  UpdateDate DATETIME NULL,
  InsertDate DATETIME NULL,
  PRIMARY KEY (ShopID, ProductID, KDSStep, KDSID)
) ENGINE=InnoDB;
