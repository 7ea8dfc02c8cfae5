-- Tables and views of the POS database that POSInterface reads and writes, in their plainest form:
-- only the columns the code and the views use. The server runs with lower_case_table_names=1,
-- since the given SQL names tables in mixed case.

CREATE TABLE productlevel (
  ProductLevelID INT NOT NULL PRIMARY KEY,
  ProductLevelCode VARCHAR(50),
  ProductLevelName VARCHAR(100),
  IsShop TINYINT NOT NULL DEFAULT 0,
  IsInv TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE document (
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  DocumentTypeID INT NOT NULL DEFAULT 0,
  DocumentYear INT NOT NULL DEFAULT 0,
  DocumentMonth INT NOT NULL DEFAULT 0,
  DocumentNumber INT NOT NULL DEFAULT 0,
  DocumentDate DATE,
  DocumentStatus INT NOT NULL DEFAULT 0,
  ProductLevelID INT NOT NULL DEFAULT 0,
  ToInvID INT NOT NULL DEFAULT 0,
  FromInvID INT NOT NULL DEFAULT 0,
  DocumentIDRef INT NOT NULL DEFAULT 0,
  DocIDRefShopID INT NOT NULL DEFAULT 0,
  DocumentBatchID INT NOT NULL DEFAULT 0,
  DocumentBatchShopID INT NOT NULL DEFAULT 0,
  Remark VARCHAR(255),
  InvoiceRef VARCHAR(100),
  VATPercent DECIMAL(18,4) NOT NULL DEFAULT 0,
  InputBy INT NOT NULL DEFAULT 0,
  InsertDate DATETIME,
  ApproveBy INT NOT NULL DEFAULT 0,
  ApproveDate DATETIME,
  AlreadyExportToERP TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentID, ShopID)
);

CREATE TABLE docdetail (
  DocDetailID INT NOT NULL,
  DocumentID INT NOT NULL,
  ShopID INT NOT NULL,
  ProductID INT NOT NULL DEFAULT 0,
  ProductUnit INT NOT NULL DEFAULT 0,
  ProductAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductDiscount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductDiscountAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductPricePerUnit DECIMAL(18,4) NOT NULL DEFAULT 0,
  MarkUp DECIMAL(18,4) NOT NULL DEFAULT 0,
  PricePerUnitBeforeMark DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductTax DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductTaxType INT NOT NULL DEFAULT 0,
  UnitID INT NOT NULL DEFAULT 0,
  UnitName VARCHAR(50),
  UnitSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ProductNetPrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  RequestSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PrepareSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  TransferSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  ROSmallAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  DefaultInCompare INT NOT NULL DEFAULT 0,
  PRIMARY KEY (DocDetailID, DocumentID, ShopID)
);

CREATE TABLE docdetailtemp LIKE docdetail;

CREATE TABLE documentbatch (
  DocumentBatchID INT NOT NULL,
  ShopID INT NOT NULL,
  BatchTypeID INT NOT NULL DEFAULT 0,
  BatchYear INT NOT NULL DEFAULT 0,
  BatchMonth INT NOT NULL DEFAULT 0,
  BatchNumber INT NOT NULL DEFAULT 0,
  PRIMARY KEY (DocumentBatchID, ShopID)
);

CREATE TABLE documenttype (
  DocumentTypeID INT NOT NULL,
  ShopID INT NOT NULL,
  LangID INT NOT NULL,
  DocumentTypeName VARCHAR(100),
  DocumentTypeHeader VARCHAR(20),
  PRIMARY KEY (DocumentTypeID, ShopID, LangID)
);

CREATE TABLE maxdocumentid (
  ShopID INT NOT NULL,
  IsDocumentOrBatch INT NOT NULL,
  MaxDocumentID INT NOT NULL DEFAULT 0,
  PRIMARY KEY (ShopID, IsDocumentOrBatch)
);

CREATE TABLE maxdocumentnumber (
  ShopID INT NOT NULL,
  DocType INT NOT NULL,
  IsDocumentOrBatch INT NOT NULL,
  DocumentYear INT NOT NULL,
  DocumentMonth INT NOT NULL,
  MaxDocumentNumber INT NOT NULL DEFAULT 0,
  PRIMARY KEY (ShopID, DocType, IsDocumentOrBatch, DocumentYear, DocumentMonth)
);

CREATE TABLE maxsddocument (
  ShopID INT NOT NULL,
  DocumentYear INT NOT NULL,
  DocumentMonth INT NOT NULL,
  SDCode VARCHAR(5) NOT NULL,
  MaxSDDocumentID INT NOT NULL DEFAULT 0,
  PRIMARY KEY (ShopID, DocumentYear, DocumentMonth, SDCode)
);

CREATE TABLE materials (
  MaterialID INT NOT NULL PRIMARY KEY,
  MaterialCode VARCHAR(50),
  UnitSmallID INT NOT NULL DEFAULT 0
);

CREATE TABLE products (
  ProductID INT NOT NULL PRIMARY KEY,
  ProductCode VARCHAR(50),
  ProductName VARCHAR(200)
);

CREATE TABLE ordertransaction (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ShopID INT NOT NULL DEFAULT 0,
  SaleDate DATE,
  ReceiptID INT NOT NULL DEFAULT 0,
  DocType INT NOT NULL DEFAULT 0,
  TransactionStatusID INT NOT NULL DEFAULT 0,
  TransactionVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  ReceiptSalePrice DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE orderdetail (
  OrderDetailID INT NOT NULL,
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ProductID INT NOT NULL DEFAULT 0,
  ProductSetType INT NOT NULL DEFAULT 0,
  OrderStatusID INT NOT NULL DEFAULT 0,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PricePerUnitExcludeVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  PricePerUnitIncludeVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  TotalPriceExcludeVAT DECIMAL(18,4) NOT NULL DEFAULT 0,
  VATAmount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (OrderDetailID, TransactionID, ComputerID)
);

CREATE TABLE ordertransactionfulltaxinvoice (
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  ReceiptID INT NOT NULL DEFAULT 0,
  InvoiceDate DATE,
  FullTaxStatus INT NOT NULL DEFAULT 0,
  PRIMARY KEY (TransactionID, ComputerID)
);

CREATE TABLE paydetail (
  PayDetailID INT NOT NULL,
  TransactionID INT NOT NULL,
  ComputerID INT NOT NULL,
  PayTypeID INT NOT NULL DEFAULT 0,
  Amount DECIMAL(18,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (PayDetailID, TransactionID, ComputerID)
);

CREATE TABLE paytype (
  TypeID INT NOT NULL PRIMARY KEY,
  PayTypeCode VARCHAR(10)
);

CREATE TABLE sessionenddaydetail (
  ProductLevelID INT NOT NULL,
  SessionDate DATE NOT NULL,
  IsEndDay TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (ProductLevelID, SessionDate)
);

CREATE TABLE sap_mappingcustomercode (
  ShopID INT NOT NULL PRIMARY KEY,
  CustomerCode VARCHAR(50),
  ServicechargeCode VARCHAR(50)
);

CREATE TABLE sap_finishgood (
  ProductID INT NOT NULL PRIMARY KEY
);

CREATE TABLE sap_reportfinishwate (
  transactionid INT NOT NULL,
  computerid INT NOT NULL,
  shopid INT NOT NULL,
  area_code VARCHAR(50),
  saledate DATE,
  saledatetext VARCHAR(8),
  receiptnumber VARCHAR(50),
  productid INT NOT NULL DEFAULT 0,
  productcode VARCHAR(50),
  totalamount DECIMAL(18,4) NOT NULL DEFAULT 0,
  datatype INT NOT NULL DEFAULT 0,
  alreadyexporttoerp TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE sap_mappingfinishwate (
  transactionid INT NOT NULL,
  computerid INT NOT NULL,
  shopid INT NOT NULL,
  saledate DATE
);

CREATE TABLE sap_mappingordertransaction LIKE sap_mappingfinishwate;

CREATE TABLE sap_salereportproductbydate (
  shopid INT NOT NULL,
  saledate DATE,
  productid INT NOT NULL DEFAULT 0,
  productcode VARCHAR(50),
  totalamount DECIMAL(18,4) NOT NULL DEFAULT 0,
  alreadyexporttoerp TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE sap_mappingsalebyproduct (
  shopid INT NOT NULL,
  saledate DATE
);

CREATE TABLE sap_salereportbybatch (
  transactionid INT NOT NULL,
  computerid INT NOT NULL,
  shopid INT NOT NULL,
  saledate DATE,
  div_code VARCHAR(20), area_code VARCHAR(50), series_no VARCHAR(20), reference VARCHAR(50),
  date_created VARCHAR(8), type VARCHAR(5), terminal_no VARCHAR(20), tax_rate VARCHAR(20),
  pay_type VARCHAR(5), credit_card VARCHAR(20), cash VARCHAR(20), voucher VARCHAR(20),
  voucher_pc VARCHAR(20), cn_note VARCHAR(20), ohter VARCHAR(20), remark VARCHAR(100),
  account_no VARCHAR(50), lin VARCHAR(10), part_no VARCHAR(50), ean_prod VARCHAR(50),
  quantity VARCHAR(20), foc_qty VARCHAR(20), unit_price VARCHAR(20), rsp_price VARCHAR(20),
  price VARCHAR(20), condition_type VARCHAR(10), pc_di VARCHAR(20), amount VARCHAR(20),
  calculate_type VARCHAR(5), disc_item VARCHAR(20), total VARCHAR(20), correct VARCHAR(20),
  status VARCHAR(5), invoice_no VARCHAR(50), purch_date VARCHAR(8), vat_amt VARCHAR(20),
  disc_ord VARCHAR(20), ref_inv VARCHAR(50), ref_batch VARCHAR(50),
  alreadyexporttoerp TINYINT NOT NULL DEFAULT 0
);

CREATE TABLE sap_mvto (
  WHCode VARCHAR(100),
  ShopCode VARCHAR(100),
  DocumentDate VARCHAR(100),
  MaterialCode VARCHAR(100),
  MaterialCodeOld VARCHAR(100),
  SaleUnitName VARCHAR(100),
  BaseUnitName VARCHAR(100),
  Per DECIMAL(18,4) NOT NULL DEFAULT 0,
  Quantity DECIMAL(18,4) NOT NULL DEFAULT 0,
  ToShopCode VARCHAR(100),
  StorageLocaion VARCHAR(100),
  RefDoc VARCHAR(100),
  STO VARCHAR(100),
  Period VARCHAR(100),
  LoadingWH VARCHAR(100),
  AlreadyExporttoERP TINYINT NOT NULL DEFAULT 0,
  InsertDate DATETIME
);

-- One row a docdetail line of an approved document not yet exported; ProductCode is the code of
-- the material whose ID the line holds.
CREATE VIEW sap_document AS
SELECT d.ShopID, d.DocumentID, d.DocumentTypeID, d.DocumentYear, d.DocumentDate, d.InvoiceRef,
       d.ToInvID, d.FromInvID, d.Remark, d.VATPercent,
       dd.ProductID, m.MaterialCode AS ProductCode, dd.ProductUnit, dd.ProductAmount, dd.ProductDiscount,
       dd.ProductTax, dd.ProductPricePerUnit, dd.ProductTaxType, dd.UnitName, dd.UnitSmallAmount,
       dd.RequestSmallAmount, dd.PrepareSmallAmount, dd.TransferSmallAmount, dd.ROSmallAmount,
       dd.UnitID, dd.ProductNetPrice
FROM document d
INNER JOIN docdetail dd ON dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID
INNER JOIN materials m ON m.MaterialID = dd.ProductID
WHERE d.DocumentStatus = 2 AND d.AlreadyExportToERP = 0;

-- Received transfers (type 25) whose received amount differs from the transferred one.
CREATE VIEW sap_documentreceivevariance AS
SELECT * FROM sap_document WHERE DocumentTypeID = 25 AND TransferSmallAmount <> UnitSmallAmount;

-- Stock counts for expense (type 30).
CREATE VIEW sap_countstockforexpense AS
SELECT * FROM sap_document WHERE DocumentTypeID = 30;

-- One row a line of a sale (status 2) or voided (status 4) bill not yet mapped, for each of the
-- bill's cash or card payments. No productcode: its caller adds one from products.
CREATE VIEW sap_salereportbybill AS
SELECT ot.ShopID AS shopid, ot.SaleDate AS saledate, ot.ReceiptID AS receiptid, ot.TransactionID AS transactionid,
       ot.ComputerID AS computerid, od.OrderDetailID AS orderdetailid, od.ProductID AS productid,
       od.ProductSetType AS productsettype, od.OrderStatusID AS orderstatusid,
       CASE ot.TransactionStatusID WHEN 2 THEN 'S' ELSE 'V' END AS transactioncode, pt.PayTypeCode AS paytypecode,
       od.Amount AS quantity, od.PricePerUnitExcludeVAT AS unit_price_excludevat, od.PricePerUnitIncludeVAT AS rsp_price,
       od.TotalPriceExcludeVAT AS correct_excludevat, od.VATAmount AS vat_amt, ot.ReceiptSalePrice AS receiptsaleprice
FROM ordertransaction ot
INNER JOIN orderdetail od ON od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID
INNER JOIN paydetail pd ON pd.TransactionID = ot.TransactionID AND pd.ComputerID = ot.ComputerID AND pd.PayTypeID IN (1, 2)
INNER JOIN paytype pt ON pt.TypeID = pd.PayTypeID
LEFT JOIN sap_mappingordertransaction m ON m.transactionid = ot.TransactionID AND m.computerid = ot.ComputerID
WHERE ot.TransactionStatusID IN (2, 4) AND m.transactionid IS NULL;

-- Day totals of quantity a shop and product, of sale bills whose shop and day are not yet mapped.
CREATE VIEW sap_salereportbyproduct AS
SELECT ot.ShopID AS shopid, ot.SaleDate AS saledate, od.ProductID AS productid, p.ProductCode AS productcode,
       SUM(od.Amount) AS totalamount
FROM ordertransaction ot
INNER JOIN orderdetail od ON od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID
INNER JOIN products p ON p.ProductID = od.ProductID
LEFT JOIN sap_mappingsalebyproduct m ON m.shopid = ot.ShopID AND m.saledate = ot.SaleDate
WHERE ot.TransactionStatusID = 2 AND m.shopid IS NULL
GROUP BY ot.ShopID, ot.SaleDate, od.ProductID, p.ProductCode;

-- One row a line of a waste bill (status 11) not yet mapped.
CREATE VIEW sap_wastefinishgood AS
SELECT ot.TransactionID AS transactionid, ot.ComputerID AS computerid, ot.ShopID AS shopid, ot.SaleDate AS saledate,
       ot.ReceiptID AS receiptid, ot.DocType AS doctype, od.ProductID AS productid, p.ProductCode AS productcode,
       od.Amount AS totalamount
FROM ordertransaction ot
INNER JOIN orderdetail od ON od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID
INNER JOIN products p ON p.ProductID = od.ProductID
LEFT JOIN sap_mappingfinishwate m ON m.transactionid = ot.TransactionID AND m.computerid = ot.ComputerID
WHERE ot.TransactionStatusID = 11 AND m.transactionid IS NULL;
