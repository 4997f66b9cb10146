-- Tables of the auto-print batch page, for MariaDB. Safe to load again.
CREATE TABLE IF NOT EXISTS ShopData (          -- inventories
  ShopID INT AUTO_INCREMENT PRIMARY KEY,
  ShopName VARCHAR(100) NOT NULL
);
CREATE TABLE IF NOT EXISTS StaffData (
  StaffID INT AUTO_INCREMENT PRIMARY KEY,
  StaffFirstName VARCHAR(100) NOT NULL,
  StaffLastName VARCHAR(100) NOT NULL
);
CREATE TABLE IF NOT EXISTS Materials (
  MaterialID INT AUTO_INCREMENT PRIMARY KEY,
  MaterialCode VARCHAR(50) NOT NULL,
  MaterialName VARCHAR(200) NOT NULL,
  UnitLargeName VARCHAR(50) NOT NULL
);
CREATE TABLE IF NOT EXISTS MaterialStock (     -- what an inventory holds now
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL,
  PRIMARY KEY (ShopID, MaterialID)
);
CREATE TABLE IF NOT EXISTS DocumentType (      -- document types of an inventory
  DocumentTypeID INT NOT NULL,
  ShopID INT NOT NULL,
  TransferGroup TINYINT NOT NULL,              -- 1 transfer, 2 borrow, 3 prepare, 4 return
  PrinterNameForAutoCreateRequestBatch VARCHAR(200) NOT NULL DEFAULT '',
  PRIMARY KEY (DocumentTypeID, ShopID)
);
CREATE TABLE IF NOT EXISTS Document (          -- requests of ShopID waiting on ToShopID
  DocumentID INT AUTO_INCREMENT PRIMARY KEY,
  ShopID INT NOT NULL,
  ToShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DueDate DATE NULL,
  RequestBatchID INT NOT NULL DEFAULT 0        -- 0 until batched
);
CREATE TABLE IF NOT EXISTS DocDetail (
  DocumentID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL
);
CREATE TABLE IF NOT EXISTS DocumentBatch (
  DocumentBatchID INT AUTO_INCREMENT PRIMARY KEY,
  DocumentShopID INT NOT NULL,
  BatchType TINYINT NOT NULL,                  -- 1 request batch, 2 prepare batch
  DocumentTypeID INT NOT NULL,
  RequestBatchID INT NOT NULL DEFAULT 0,       -- of a prepare batch
  BatchNumber VARCHAR(30) NOT NULL DEFAULT '',
  BatchRefNumber VARCHAR(30) NOT NULL DEFAULT '',
  BatchDate DATETIME NOT NULL,
  BatchDeliveryDate DATE NULL,
  BatchNote TEXT NOT NULL,
  InsertStaffID INT NOT NULL DEFAULT 0,
  UpdateStaffID INT NOT NULL DEFAULT 0,
  ApproveStaffID INT NOT NULL DEFAULT 0,
  CancelStaffID INT NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS BatchDetail (       -- prepare batch: amount of each material for each requesting inventory
  DocumentBatchID INT NOT NULL,
  ShopID INT NOT NULL,
  MaterialID INT NOT NULL,
  Amount DECIMAL(18,4) NOT NULL
);
