-- Stand-in for the SAP Business One company database, read by the Web API through the
-- connection AlraTecSAPCnx and written by the web-service stand-in (Program.vb). Loaded into the
-- database alratecsap by scripts/db-start.sh when that database has no tables.

-- The tables the Web API's raw SQL reads, with the columns it reads (OITM also through o.* into
-- ProductoSAPModel).
CREATE TABLE OITM (
  ItemCode VARCHAR(50) NOT NULL,
  ItemName VARCHAR(200) NULL,
  CodeBars VARCHAR(254) NULL,
  sellItem CHAR(1) NOT NULL DEFAULT 'Y',
  QryGroup5 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup6 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup7 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup8 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup13 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup23 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup24 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup25 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup26 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup27 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup32 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup33 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup40 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup42 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup44 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup49 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup50 CHAR(1) NOT NULL DEFAULT 'N',
  QryGroup51 CHAR(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (ItemCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Stock and maximum of an item in a warehouse.
CREATE TABLE OITW (
  ItemCode VARCHAR(50) NOT NULL,
  WhsCode VARCHAR(100) NOT NULL,
  OnHand DECIMAL(19,6) NULL DEFAULT 0,
  MaxStock DECIMAL(19,6) NULL DEFAULT 0,
  PRIMARY KEY (ItemCode, WhsCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Price of an item in a price list.
CREATE TABLE ITM1 (
  ItemCode VARCHAR(50) NOT NULL,
  PriceList SMALLINT NOT NULL,
  Price DECIMAL(19,6) NULL,
  PRIMARY KEY (ItemCode, PriceList)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Stock transfers: header (Filler is the origin warehouse) and lines (WhsCode the destination).
CREATE TABLE OWTR (
  DocEntry INT NOT NULL AUTO_INCREMENT,
  DocNum INT NOT NULL,
  DocDate DATETIME NOT NULL,
  Filler VARCHAR(100) NULL,
  JrnlMemo VARCHAR(50) NULL,
  Comments VARCHAR(254) NULL,
  PRIMARY KEY (DocEntry)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE WTR1 (
  DocEntry INT NOT NULL,
  ItemCode VARCHAR(50) NOT NULL,
  WhsCode VARCHAR(100) NOT NULL,
  Quantity DECIMAL(19,6) NOT NULL,
  KEY (DocEntry)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- What the web service records: business partners, delivery notes, invoices (with their lines)
-- and incoming payments. NumAtCard holds the PoS key the document was made from (the sale's
-- ticket, or the invoice id of a global invoice and its payment).
CREATE TABLE OCRD (
  CardCode VARCHAR(50) NOT NULL,
  CardName VARCHAR(255) NULL,
  LicTradNum VARCHAR(100) NULL,
  E_Mail VARCHAR(255) NULL,
  PRIMARY KEY (CardCode)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE ODLN (
  DocEntry INT NOT NULL AUTO_INCREMENT,
  NumAtCard VARCHAR(100) NOT NULL,
  DocDate DATETIME NOT NULL,
  DocTotal DECIMAL(19,6) NOT NULL,
  CANCELED CHAR(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (DocEntry),
  KEY (NumAtCard)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE DLN1 (
  DocEntry INT NOT NULL,
  LineNum INT NOT NULL,
  ItemCode VARCHAR(50) NULL,
  Quantity DECIMAL(19,6) NOT NULL,
  Price DECIMAL(19,6) NOT NULL,
  WhsCode VARCHAR(100) NULL,
  PRIMARY KEY (DocEntry, LineNum)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE OINV LIKE ODLN;
CREATE TABLE INV1 LIKE DLN1;
CREATE TABLE ORCT LIKE ODLN;
