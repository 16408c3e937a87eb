-- The tables that POSMySQL's own queries name, with the columns they read and write.
CREATE TABLE IF NOT EXISTS IDRangeType (
  IDRangeTypeID INT NOT NULL PRIMARY KEY,
  Description VARCHAR(50) NOT NULL
);
CREATE TABLE IF NOT EXISTS IDRange (
  ProductLevelID INT NOT NULL,
  IDRangeTypeID INT NOT NULL,
  MinID INT NOT NULL,
  MaxID INT NOT NULL,
  PRIMARY KEY (ProductLevelID, IDRangeTypeID)
);
CREATE TABLE IF NOT EXISTS language (
  LangID INT NOT NULL PRIMARY KEY,
  LangCultureString VARCHAR(20) NULL
);
CREATE TABLE IF NOT EXISTS Property (
  ID INT NOT NULL PRIMARY KEY,
  CurrencySymbol VARCHAR(50) NULL,
  CurrencyCode VARCHAR(50) NULL,
  CurrencyName VARCHAR(50) NULL,
  CurrencyFormat VARCHAR(50) NULL,
  DateFormat VARCHAR(50) NULL,
  TimeFormat VARCHAR(50) NULL,
  QtyFormat VARCHAR(50) NULL,
  ShortDate VARCHAR(50) NULL,
  ShortDateTime VARCHAR(50) NULL,
  MaterialQtyFormat VARCHAR(50) NULL,
  PercentFormat VARCHAR(50) NULL,
  NumericFormat VARCHAR(50) NULL,
  FullDateFormat VARCHAR(50) NULL,
  FullDateTimeFormat VARCHAR(50) NULL,
  AccountingFormat VARCHAR(50) NULL
);
CREATE TABLE IF NOT EXISTS DocumentType (
  DocumentTypeID INT NOT NULL,
  ShopID INT NOT NULL,
  LangID INT NOT NULL,
  DocumentTypeName VARCHAR(100) NOT NULL,
  DocumentTypeHeader VARCHAR(20) NOT NULL,
  PRIMARY KEY (DocumentTypeID, ShopID, LangID)
);
CREATE TABLE IF NOT EXISTS Document (
  DocumentID INT NOT NULL PRIMARY KEY,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL,
  DocumentYear INT NOT NULL,
  DocumentMonth INT NOT NULL,
  DocumentNumber INT NOT NULL
);
CREATE TABLE IF NOT EXISTS Products (
  ProductID INT NOT NULL PRIMARY KEY,
  ProductLevelID INT NOT NULL DEFAULT 0,
  ProductName VARCHAR(100) NULL,
  Deleted TINYINT(1) NOT NULL DEFAULT 0
);
