-- Demo data for the host stand-in: a sales invoice (SDInvoice) and a shipment (SDConsignmD) with
-- their rows, and the articles, units, taxes, price lists, companies, stores and options they
-- need. Text that the scripts compare without regard to case is COLLATE NOCASE.

-- The host's own tables: options, access rights, translations, table information, link names, users.
CREATE TABLE SAFUserOption (IDSAFUser INTEGER, Category TEXT COLLATE NOCASE, Name TEXT COLLATE NOCASE, OptValue);
-- Rights granted on an object (bits of Access, 2 = modify); no row is full access.
CREATE TABLE SAFAccess (IDSAFUser INTEGER, ObjectType TEXT COLLATE NOCASE, ObjectName TEXT COLLATE NOCASE, Access INTEGER);
CREATE TABLE SAFOptionList (Category TEXT COLLATE NOCASE, Name TEXT COLLATE NOCASE, TableName TEXT COLLATE NOCASE, Type TEXT);
CREATE TABLE SAFTranslation (SAFKey TEXT COLLATE NOCASE PRIMARY KEY, Text TEXT);
CREATE TABLE SAFTableInfo (TableName TEXT COLLATE NOCASE PRIMARY KEY, isDocument INTEGER, isRegister INTEGER, SystemTable INTEGER);
CREATE TABLE SAFLink (LinkName TEXT COLLATE NOCASE PRIMARY KEY, TableName TEXT);
CREATE TABLE SAFLock (SAFType TEXT COLLATE NOCASE, RecID INTEGER, IDSAFUser INTEGER);
CREATE TABLE SAFForms (ID INTEGER PRIMARY KEY, SAFType TEXT COLLATE NOCASE, Name TEXT);
INSERT INTO SAFForms VALUES (5, 'GRArticle', 'Articles');
CREATE TABLE SAFUser (ID INTEGER PRIMARY KEY, Name TEXT, IDGRCompany INTEGER, IDDRStore INTEGER, IDEREmployee INTEGER);

INSERT INTO SAFUser VALUES (1, 'Demo User', 1, 1, 4), (2, 'Other User', 1, 1, 0);
INSERT INTO SAFLink VALUES ('Partner', 'GRCompany'), ('SenderStore', 'DRStore'), ('ReceiverStore', 'DRStore'),
  ('Owner', 'GRCompany'), ('PartnerBAcc', 'GRBankAccount'), ('OwnerBAcc', 'GRBankAccount');
INSERT INTO SAFTableInfo VALUES ('SDInvoice', 1, 0, 0), ('SDConsignmD', 1, 0, 0), ('PDReceiptD', 1, 0, 0), ('SDInvoiceRow', 0, 0, 0), ('GRArticle', 0, 1, 0),
  ('GRCompany', 0, 1, 0), ('GRUnit', 0, 1, 0), ('GRTax', 0, 1, 0), ('DRStore', 0, 1, 0), ('GRPriceList', 0, 1, 0);
INSERT INTO SAFTranslation VALUES ('SDInvoice', 'Sales invoice'), ('Err_CurRateMissing', 'Currency rate is missing'),
  ('Err_DocDateMissing', 'Document date is missing'), ('Err_DocInClosedPeriod', 'Document date is in a closed period'),
  ('Err_DealDateMissing', 'Deal date is missing'), ('Err_DealDateOutOfRange', 'Deal date is out of range'),
  ('Err_ChangeCertifiedDoc', 'A certified document cannot be changed');
INSERT INTO SAFUserOption VALUES (0, 'GRCurrency', 'BaseCurrency', 1);

-- Registers.
CREATE TABLE GRCurrency (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT);
CREATE TABLE GRCurRate (IDGRCurrency INTEGER, RateDate DATETIME, Rate DECIMAL);
CREATE TABLE GRTax (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, TaxPercent DECIMAL);
CREATE TABLE GRUnit (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, IDFirst INTEGER, Relation DECIMAL, WholeNumber INTEGER, Code_ENG TEXT);
CREATE TABLE GRDocType (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, SAFType TEXT COLLATE NOCASE);
CREATE TABLE GRDocSeries (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, DocType TEXT COLLATE NOCASE);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, Active TEXT DEFAULT '', LocationAddr TEXT,
  DeliveryAddr TEXT, LegalAddr TEXT, RegNo TEXT,
  IDGRCompanyPriceCat INTEGER, IDGRCompanyPriceCatP INTEGER, IDGRPriceList INTEGER, IDGRPriceListC INTEGER, PriceCut DECIMAL, IDGRCurrency INTEGER,
  CreditLimit DECIMAL, Memo TEXT, IDGRTermPayment INTEGER, IDGRTermDelivery INTEGER, UnitPriceAccuracy INTEGER, PenaltyPercent DECIMAL,
  ReferenceNo TEXT, ReferenceNoS TEXT, Country TEXT, Factoring INTEGER DEFAULT 0, IDDRIntrTermDelivery INTEGER DEFAULT 0,
  IDDRIntrTransport INTEGER DEFAULT 0, IDDRIntrCustomsProc INTEGER DEFAULT 0, DeliveryLocation TEXT, IDDebtAccount INTEGER DEFAULT 0,
  IDGRTax INTEGER DEFAULT 0, IDPurchaseAccount INTEGER DEFAULT 0, IDPurchasingAgent INTEGER DEFAULT 0, IDSalesManager INTEGER DEFAULT 0,
  IDSettlCompany INTEGER DEFAULT 0, InRegionFlow INTEGER DEFAULT 0, Message TEXT DEFAULT '', ReferenceNoReq INTEGER DEFAULT 0,
  IDGRTermDeliveryP INTEGER, IDGRPriceListP INTEGER, PriceCutP DECIMAL, IDGRTermPaymentP INTEGER);
CREATE TABLE GRCompDeliveryAddr (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, DeliveryAddr TEXT);
INSERT INTO GRCompDeliveryAddr VALUES (1, 2, 'Dock 7, Harbour Rd 5');
CREATE TABLE GRCompContPerson (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, Name TEXT, CardNo TEXT COLLATE NOCASE, IsDefault INTEGER,
  ShowInReport INTEGER);
CREATE TABLE GRBankAccount (ID INTEGER PRIMARY KEY, IDGRCompany INTEGER, AccountNo TEXT, ReferenceNo TEXT, IsDefault INTEGER, ShowInReport INTEGER);
CREATE TABLE GRTermPayment (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT);
CREATE TABLE GRTermPaymentRow (ID INTEGER PRIMARY KEY, IDGRTermPayment INTEGER, PromptTime INTEGER, PenaltyPercent DECIMAL);
CREATE TABLE GRTermDelivery (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, DeliveryTime INTEGER);
CREATE TABLE DRStore (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, IDGRCompany INTEGER, IDGRPriceList INTEGER, IDComplPriceList INTEGER);
CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, Active TEXT DEFAULT '', IDGRUnit INTEGER, IDGRTax INTEGER,
  IDDRStore INTEGER, ArticleType TEXT COLLATE NOCASE, QuantityType TEXT COLLATE NOCASE, CompletionTypeIn TEXT COLLATE NOCASE,
  CompletionTypeOut TEXT COLLATE NOCASE, IDGRArticlePriceCat INTEGER, MnQuantity DECIMAL, ContentQuantity DECIMAL,
  IDRealAccount INTEGER, IDExpenseAccount INTEGER, Record_State TEXT COLLATE NOCASE DEFAULT '', IDGRDepartment INTEGER, IDGRProject INTEGER, Country TEXT, NetMass DECIMAL, IDDRIntrCNCode INTEGER, IDGRCompany INTEGER, Cost DECIMAL);
CREATE TABLE DRIntrCNCode (ID INTEGER PRIMARY KEY, Code TEXT, IDGRUnit INTEGER);
CREATE TABLE GRArticleCat (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT);
CREATE TABLE GRBarCode (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, IDGRArticle INTEGER, IDGRUnit INTEGER, ContentQuantity DECIMAL);
CREATE TABLE GRPriceList (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, Name TEXT, IDFirst INTEGER, IsBruto INTEGER,
  WithoutPriceCut INTEGER, IDGRCurrency INTEGER, BeginDate DATETIME, EndDate DATETIME, PriceCut DECIMAL);
CREATE TABLE GRPriceListRel (ID INTEGER PRIMARY KEY, IDGRPriceList INTEGER, IDGRArticle INTEGER, Price DECIMAL,
  BeginDate DATETIME, EndDate DATETIME, IDGRUnit INTEGER, QuantityPercent DECIMAL);
CREATE TABLE GRPriceLQuantity (ID INTEGER PRIMARY KEY, IDGRPriceListRel INTEGER, Quantity DECIMAL, Price DECIMAL, QuantityPercent DECIMAL);
CREATE TABLE GRCPriceList (ID INTEGER PRIMARY KEY, IDGRPriceList INTEGER, IsCertified INTEGER, ValidForAll INTEGER,
  ValidForAllExceptions INTEGER, IsBruto INTEGER, IDGRCurrency INTEGER, BeginDate DATETIME, EndDate DATETIME);
CREATE TABLE GRCPriceListRel (ID INTEGER PRIMARY KEY, IDGRCPriceList INTEGER, IDGRArticle INTEGER, Price DECIMAL, DiscountPercent DECIMAL,
  IDGRUnit INTEGER, MNQuantity DECIMAL, PriceCut DECIMAL);
CREATE TABLE GRCPriceLCompany (ID INTEGER PRIMARY KEY, IDGRCPriceList INTEGER, IDGRCompany INTEGER);
CREATE TABLE GRPriceCatRel (ID INTEGER PRIMARY KEY, IDGRArticlePriceCat INTEGER, IDGRCompanyPriceCat INTEGER, IDGRPriceList INTEGER, PriceCut DECIMAL, MinMarkup DECIMAL);
CREATE TABLE GRCompanyPriceCat (ID INTEGER PRIMARY KEY, Code TEXT, IDBasePriceList INTEGER);
CREATE TABLE GRArtCompletion (ID INTEGER PRIMARY KEY, IDGRArticle INTEGER, IDDRStore INTEGER, Quantity DECIMAL, IDGRDepartment INTEGER,
  IDGRProject INTEGER, IDWorker INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER,
  IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE TABLE GRArtCompletionRow (ID INTEGER PRIMARY KEY, IDGRArtCompletion INTEGER, IDGRArticle INTEGER, Quantity DECIMAL, PriceRegulations DECIMAL,
  IDDRStore INTEGER, IDGRUnit INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER, IDWorker INTEGER, IDGARegister1 INTEGER, IDGARegister2 INTEGER,
  IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER, IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER,
  IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE TABLE DCurBalanceStore (IDGRArticle INTEGER, IDDRStore INTEGER, Quantity DECIMAL DEFAULT 0, RQuantity DECIMAL DEFAULT 0,
  PQuantity DECIMAL DEFAULT 0, AltQuantity DECIMAL DEFAULT 0, RAltQuantity DECIMAL DEFAULT 0, PAltQuantity DECIMAL DEFAULT 0,
  AmountBase DECIMAL DEFAULT 0, AmountRef DECIMAL DEFAULT 0, BQuantity DECIMAL DEFAULT 0);

INSERT INTO GRCurrency VALUES (1, 'EUR', 'Euro');
INSERT INTO GRTax VALUES (1, '20%', 20), (2, '0%', 0);
INSERT INTO GRUnit VALUES (1, 'pcs', 'pieces', 0, 1, 1, 'pcs'), (2, 'box', 'box of 12', 1, 12, 0, 'box'), (3, 'kg', 'kilogram', 0, 1, 0, 'kg');
INSERT INTO GRBarCode VALUES (1, '4740000000017', 1, 2, 1), (2, '2312345000000', 3, 3, 2);
INSERT INTO GRDocType VALUES (1, 'INV', 'Invoice', 'SDInvoice'), (2, 'PRE', 'Prepayment', 'SDInvoice'), (3, 'SHIP', 'Shipment', 'SDConsignmD');
INSERT INTO GRDocSeries VALUES (3, 'A', 'Invoices', 'SDInvoice'), (4, 'P', 'Prepayments', 'SDInvoice'), (5, 'S', 'Stock out', 'DRStoreOut');
INSERT INTO GRCompany (ID, Code, Name, LocationAddr, IDGRPriceList, PriceCut, IDGRCurrency, CreditLimit)
  VALUES (1, 'OWN', 'Demo Ltd', 'Main St 1', 1, 0, 1, 0), (2, 'ACME', 'Acme Corp', 'Harbour Rd 5', 1, 0, 1, 0);
INSERT INTO GRTermPayment VALUES (1, '30D', '30 days');
INSERT INTO GRTermPaymentRow VALUES (1, 1, 10, 0), (2, 1, 30, 0.05);
INSERT INTO GRTermDelivery VALUES (1, '2W', 'Two weeks', 14);
INSERT INTO DRStore (ID, Code, Name, IDGRCompany) VALUES (1, 'MAIN', 'Main warehouse', 1), (2, 'SHOP', 'Shop', 1);
INSERT INTO GRArticle (ID, Code, Name, IDGRUnit, IDGRTax, IDDRStore, ArticleType, QuantityType, CompletionTypeIn, CompletionTypeOut, MnQuantity, ContentQuantity)
  VALUES (1, 'PEN', 'Ball pen', 1, 1, 1, 'G', '', '', '', 0, 1), (2, 'PAPER', 'Paper A4', 1, 1, 1, 'G', '', '', '', 0, 1),
  (3, 'CHEESE', 'Cheese', 3, 1, 1, 'G', '', '', '', 0, 1), (4, 'KIT', 'Office kit', 1, 1, 1, 'G', '', 'C', 'C', 0, 1);
-- The kit is a set of a pen, paper and cheese.
INSERT INTO GRArtCompletion (ID, IDGRArticle, IDDRStore, Quantity) VALUES (1, 4, 1, 1);
INSERT INTO GRArtCompletionRow (ID, IDGRArtCompletion, IDGRArticle, Quantity, IDGRUnit, PriceRegulations) VALUES (1, 1, 1, 1, 1, 10), (2, 1, 2, 1, 1, 10),
  (3, 1, 3, 1, 3, 10);
INSERT INTO GRArticleCat VALUES (1, 'OFFICE', 'Office supplies');
INSERT INTO GRPriceList (ID, Code, Name, IDFirst, IsBruto, WithoutPriceCut, IDGRCurrency, BeginDate, PriceCut)
  VALUES (1, 'BASE', 'Base prices', 0, 0, 0, 1, '2020-01-01', 0);
UPDATE GRPriceList SET EndDate = '1899-12-30';
UPDATE GRCompany SET LegalAddr = 'Harbour Rd 5' WHERE ID = 2;
INSERT INTO GRPriceListRel (ID, IDGRPriceList, IDGRArticle, Price, BeginDate, IDGRUnit)
  VALUES (1, 1, 1, 2.5, '2020-01-01', 1), (2, 1, 2, 4.2, '2020-01-01', 1), (3, 1, 3, 8, '2020-01-01', 3);
INSERT INTO DCurBalanceStore (IDGRArticle, IDDRStore, Quantity, AmountBase) VALUES (1, 1, 100, 120), (2, 1, 50, 150), (1, 2, 10, 30);

-- The sales invoice and its rows.
CREATE TABLE SDInvoice (ID INTEGER PRIMARY KEY, IDGRDocType INTEGER, IDGRDocSeries INTEGER, DocNo INTEGER, SourceDocNo TEXT, DocDate DATETIME,
  DealDate DATETIME, PromptDate DATETIME, DeliveryDate DATETIME, DocState TEXT COLLATE NOCASE, DealState TEXT COLLATE NOCASE,
  BookState TEXT COLLATE NOCASE, Record_State TEXT COLLATE NOCASE, IDGRCompany INTEGER, IDPartner INTEGER, IDOwner INTEGER,
  CompanyName TEXT, CompanyAddr TEXT, IDGRBankAccount INTEGER, IDGRCurrency INTEGER, ExchangeRate DECIMAL, ExchangeRateRef DECIMAL,
  IDGRPriceList INTEGER, PriceList TEXT, PriceCut DECIMAL, IDDRStore INTEGER, IDGRTax INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER,
  IDWorker INTEGER, IDGARegister INTEGER, IDGBRegister INTEGER, IDGRTermPayment INTEGER, IDGRTermDelivery INTEGER, PenaltyPercent DECIMAL,
  IDGRCompContPerson INTEGER, IDOwnerBAcc INTEGER, IDPartnerBAcc INTEGER, IDDebtAccount INTEGER, IDEREmployee INTEGER, PartnerName TEXT,
  PartnerAddr TEXT, DeliveryLocation TEXT, PromptTime INTEGER, Factoring INTEGER, InRegionFlow INTEGER, IsApproximated INTEGER, BookedOrder INTEGER,
  IDSRStatus INTEGER, IDPurchasingAgent INTEGER, IDSalesManager INTEGER, IDSettlCompany INTEGER, IDSAFUser INTEGER, IDSDInvoice INTEGER, IDSDOrder INTEGER, IDSAFFile INTEGER, FileSource TEXT,
  RefType TEXT COLLATE NOCASE, IDDRIntrCustomsProc INTEGER, IDDRIntrTermDelivery INTEGER, IDDRIntrTransport INTEGER,
  ReferenceNo TEXT, Country TEXT, IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER, TotalAmount DECIMAL, TotalAmountBase DECIMAL, TaxAmount DECIMAL, TaxAmountBase DECIMAL, TaxAmountRef DECIMAL, Gross_Net INTEGER, ApproxDifference DECIMAL,
  ApproxDifferenceBase DECIMAL, ApproxDifferenceRef DECIMAL, TotalAmountRef DECIMAL, APInvoice INTEGER DEFAULT 0, IsCertified INTEGER DEFAULT 0, Memo TEXT);
CREATE TABLE SDInvoiceRow (ID INTEGER PRIMARY KEY, IDDoc INTEGER, IDFirst INTEGER, IDGRArticle INTEGER, IDGRArticleCat INTEGER, AltBarCode TEXT, Name TEXT, ArticleType TEXT COLLATE NOCASE,
  CompletionType TEXT COLLATE NOCASE, IDGRUnit INTEGER, IDGRBarCode INTEGER, Quantity DECIMAL, BaseQuantity DECIMAL, AltQuantity DECIMAL,
  UnitPrice DECIMAL, BaseUnitPrice DECIMAL, Price DECIMAL, DiscountPercent DECIMAL, Discount DECIMAL, Amount DECIMAL, AmountBase DECIMAL, AmountRef DECIMAL,
  GrossAmount DECIMAL, Cost DECIMAL, CostRef DECIMAL, IDGRTax INTEGER, TaxAmount DECIMAL, TaxAmountBase DECIMAL, TaxAmountRef DECIMAL, IDDRStore INTEGER,
  IDGRCompany INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER, IDWorker INTEGER, IDGARegister INTEGER, IDGBRegister INTEGER,
  IDBRAccount INTEGER, IDPurchaseAccount INTEGER, IDRealExpenseAccount INTEGER, IDRealIncomeAccount INTEGER, OrderRowID INTEGER,
  OrderedQuantity DECIMAL, ShippedQuantity DECIMAL, IDGRCPriceList INTEGER, StatAmount DECIMAL, DeliveryDate DATETIME, Country TEXT, NetMass DECIMAL, CNQuantity DECIMAL, IDGRPriceList INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);

INSERT INTO SDInvoice (ID, IDGRDocType, SourceDocNo, DocDate, DealDate, PromptDate, DeliveryDate, DocState, DealState, IDGRCompany, IDPartner,
  CompanyName, IDGRCurrency, ExchangeRate, IDGRPriceList, PriceCut, IDDRStore, IDGRTax, TotalAmount, TotalAmountBase)
  VALUES (1, 1, '1001', '2026-12-01', '2026-12-01', '2026-12-15', '2026-12-01', '', '', 2, 2, 'Acme Corp', 1, 0, 1, 0, 1, 1, 30, 30);
INSERT INTO SDInvoiceRow (ID, IDDoc, IDGRArticle, Name, ArticleType, CompletionType, IDGRUnit, Quantity, BaseQuantity, UnitPrice, Price,
  DiscountPercent, Amount, GrossAmount, IDGRTax, IDDRStore)
  VALUES (1, 1, 1, 'Ball pen', 'G', '', 1, 10, 10, 2.5, 2.5, 0, 25, 30, 1, 1);

CREATE TABLE GDTax (ID INTEGER PRIMARY KEY, IDGDocument INTEGER, IDGRTax INTEGER, TaxAmount DECIMAL, TaxAmountBase DECIMAL, TaxAmountRef DECIMAL);
INSERT INTO GDTax VALUES (1, 1, 1, 5, 5, 0), (2, 2, 1, 20, 20, 0);

-- A shipment (SDConsignmD), a store document: its rows are DDStoreDRow, with lots (DRStockReserve)
-- related to the rows (DRStockReserveRel) and their balances (DCurDRStockReserve).
CREATE TABLE SDConsignmD (ID INTEGER PRIMARY KEY, IDGRDocType INTEGER, IDGRDocSeries INTEGER, DocNo INTEGER, SourceDocNo TEXT, DocDate DATETIME,
  DealDate DATETIME, PromptDate DATETIME, DeliveryDate DATETIME, DocState TEXT COLLATE NOCASE, DealState TEXT COLLATE NOCASE,
  BookState TEXT COLLATE NOCASE, Record_State TEXT COLLATE NOCASE, IDGRCompany INTEGER, IDPartner INTEGER, IDOwner INTEGER,
  CompanyName TEXT, CompanyAddr TEXT, IDGRBankAccount INTEGER, IDGRCurrency INTEGER, ExchangeRate DECIMAL, ExchangeRateRef DECIMAL,
  IDGRPriceList INTEGER, PriceList TEXT, PriceCut DECIMAL, IDDRStore INTEGER, IDGRTax INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER,
  IDWorker INTEGER, IDGARegister INTEGER, IDGBRegister INTEGER, IDGRTermPayment INTEGER, IDGRTermDelivery INTEGER, PenaltyPercent DECIMAL,
  IDGRCompContPerson INTEGER, IDOwnerBAcc INTEGER, IDPartnerBAcc INTEGER, IDDebtAccount INTEGER, IDEREmployee INTEGER, PartnerName TEXT,
  PartnerAddr TEXT, DeliveryLocation TEXT, PromptTime INTEGER, Factoring INTEGER, InRegionFlow INTEGER, IsApproximated INTEGER, BookedOrder INTEGER,
  IDSRStatus INTEGER, IDPurchasingAgent INTEGER, IDSalesManager INTEGER, IDSettlCompany INTEGER, IDSAFUser INTEGER, IDSDInvoice INTEGER, IDSDOrder INTEGER, IDSAFFile INTEGER, FileSource TEXT,
  RefType TEXT COLLATE NOCASE, IDDRIntrCustomsProc INTEGER, IDDRIntrTermDelivery INTEGER, IDDRIntrTransport INTEGER,
  ReferenceNo TEXT, Country TEXT, IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER, TotalAmount DECIMAL, TotalAmountBase DECIMAL, TaxAmount DECIMAL, TaxAmountBase DECIMAL, TaxAmountRef DECIMAL, Gross_Net INTEGER, ApproxDifference DECIMAL,
  ApproxDifferenceBase DECIMAL, ApproxDifferenceRef DECIMAL, TotalAmountRef DECIMAL, APInvoice INTEGER DEFAULT 0, IsCertified INTEGER DEFAULT 0, Memo TEXT);
CREATE TABLE DDStoreDRow (ID INTEGER PRIMARY KEY, IDDoc INTEGER, IDGRArticle INTEGER, IDGRArticleCat INTEGER, AltBarCode TEXT, Name TEXT, ArticleType TEXT COLLATE NOCASE,
  CompletionType TEXT COLLATE NOCASE, IDGRUnit INTEGER, IDGRBarCode INTEGER, Quantity DECIMAL, BaseQuantity DECIMAL, AltQuantity DECIMAL,
  UnitPrice DECIMAL, BaseUnitPrice DECIMAL, Price DECIMAL, DiscountPercent DECIMAL, Discount DECIMAL, Amount DECIMAL, AmountBase DECIMAL, AmountRef DECIMAL,
  GrossAmount DECIMAL, Cost DECIMAL, CostRef DECIMAL, IDGRTax INTEGER, TaxAmount DECIMAL, TaxAmountBase DECIMAL, TaxAmountRef DECIMAL, IDDRStore INTEGER, IDSenderStore INTEGER, IDReceiverStore INTEGER, DealState TEXT COLLATE NOCASE, IDFirst INTEGER,
  IDGRCompany INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER, IDWorker INTEGER, IDGARegister INTEGER, IDGBRegister INTEGER,
  IDBRAccount INTEGER, IDPurchaseAccount INTEGER, IDRealExpenseAccount INTEGER, IDRealIncomeAccount INTEGER, OrderRowID INTEGER,
  OrderedQuantity DECIMAL, ShippedQuantity DECIMAL, IDGRCPriceList INTEGER, StatAmount DECIMAL, DeliveryDate DATETIME, Country TEXT, NetMass DECIMAL, CNQuantity DECIMAL, IDGRPriceList INTEGER,
  IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER);
CREATE TABLE DRStockReserve (ID INTEGER PRIMARY KEY, IDDDStoreDRow INTEGER, IDGRArticle INTEGER, SerialNo TEXT COLLATE NOCASE, Name TEXT,
  IDDRStore INTEGER, Quantity DECIMAL, AltQuantity DECIMAL);
CREATE TABLE DRStockReserveRel (ID INTEGER PRIMARY KEY, IDDDStoreDRow INTEGER, IDDRStockReserve INTEGER, IDDRStore INTEGER,
  Quantity DECIMAL, AltQuantity DECIMAL);
CREATE TABLE DCurDRStockReserve (IDGRArticle INTEGER, IDDRStore INTEGER, IDDRStockReserve INTEGER, Quantity DECIMAL DEFAULT 0,
  RQuantity DECIMAL DEFAULT 0, PQuantity DECIMAL DEFAULT 0, AltQuantity DECIMAL DEFAULT 0, RAltQuantity DECIMAL DEFAULT 0,
  PAltQuantity DECIMAL DEFAULT 0);

INSERT INTO SDConsignmD (ID, IDGRDocType, SourceDocNo, DocDate, DealDate, PromptDate, DeliveryDate, DocState, DealState, IDGRCompany, IDPartner,
  CompanyName, IDGRCurrency, ExchangeRate, IDGRPriceList, PriceCut, IDDRStore, IDGRTax, TotalAmount, TotalAmountBase)
  VALUES (2, 1, 'S-1', '2026-12-01', '2026-12-01', '2026-12-15', '2026-12-01', '', '', 2, 2, 'Acme Corp', 1, 0, 1, 0, 1, 1, 120, 120);
-- Lots of pens in the main warehouse, from the receipt's rows: L1 (3 free) came in before L2 (5 free).
INSERT INTO DRStockReserve (ID, IDDDStoreDRow, IDGRArticle, SerialNo, Name, IDDRStore) VALUES (11, 20, 1, 'L1', 'L1', 1), (12, 21, 1, 'L2', 'L2', 1);
INSERT INTO DCurDRStockReserve (IDGRArticle, IDDRStore, IDDRStockReserve, Quantity) VALUES (1, 1, 11, 3), (1, 1, 12, 5);
INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, Name, ArticleType, CompletionType, IDGRUnit, Quantity, BaseQuantity, UnitPrice, Price,
  Amount, GrossAmount, Cost, IDGRTax, IDSenderStore)
  VALUES (1, 2, 1, 'Ball pen', 'G', '', 1, 4, 4, 25, 25, 100, 120, 48, 1, 1);

-- A receipt (PDReceiptD), the other store document, with the same rows.
CREATE TABLE PDReceiptD (ID INTEGER PRIMARY KEY, IDGRDocType INTEGER, IDGRDocSeries INTEGER, DocNo INTEGER, SourceDocNo TEXT, DocDate DATETIME,
  DealDate DATETIME, PromptDate DATETIME, DeliveryDate DATETIME, DocState TEXT COLLATE NOCASE, DealState TEXT COLLATE NOCASE,
  BookState TEXT COLLATE NOCASE, Record_State TEXT COLLATE NOCASE, IDGRCompany INTEGER, IDPartner INTEGER, IDOwner INTEGER,
  CompanyName TEXT, CompanyAddr TEXT, IDGRBankAccount INTEGER, IDGRCurrency INTEGER, ExchangeRate DECIMAL, ExchangeRateRef DECIMAL,
  IDGRPriceList INTEGER, PriceList TEXT, PriceCut DECIMAL, IDDRStore INTEGER, IDGRTax INTEGER, IDGRDepartment INTEGER, IDGRProject INTEGER,
  IDWorker INTEGER, IDGARegister INTEGER, IDGBRegister INTEGER, IDGRTermPayment INTEGER, IDGRTermDelivery INTEGER, PenaltyPercent DECIMAL,
  IDGRCompContPerson INTEGER, IDOwnerBAcc INTEGER, IDPartnerBAcc INTEGER, IDDebtAccount INTEGER, IDEREmployee INTEGER, PartnerName TEXT,
  PartnerAddr TEXT, DeliveryLocation TEXT, PromptTime INTEGER, Factoring INTEGER, InRegionFlow INTEGER, IsApproximated INTEGER, BookedOrder INTEGER,
  IDSRStatus INTEGER, IDPurchasingAgent INTEGER, IDSalesManager INTEGER, IDSettlCompany INTEGER, IDSAFUser INTEGER, IDSDInvoice INTEGER, IDSDOrder INTEGER, IDSAFFile INTEGER, FileSource TEXT,
  RefType TEXT COLLATE NOCASE, IDDRIntrCustomsProc INTEGER, IDDRIntrTermDelivery INTEGER, IDDRIntrTransport INTEGER,
  ReferenceNo TEXT, Country TEXT, IDGARegister1 INTEGER, IDGARegister2 INTEGER, IDGARegister3 INTEGER, IDGARegister4 INTEGER, IDGARegister5 INTEGER,
  IDGBRegister1 INTEGER, IDGBRegister2 INTEGER, IDGBRegister3 INTEGER, IDGBRegister4 INTEGER, IDGBRegister5 INTEGER, TotalAmount DECIMAL, TotalAmountBase DECIMAL, TaxAmount DECIMAL, TaxAmountBase DECIMAL, TaxAmountRef DECIMAL, Gross_Net INTEGER, ApproxDifference DECIMAL,
  ApproxDifferenceBase DECIMAL, ApproxDifferenceRef DECIMAL, TotalAmountRef DECIMAL, APInvoice INTEGER DEFAULT 0, IsCertified INTEGER DEFAULT 0, Memo TEXT, IDPDInvoice INTEGER, IDPDOrder INTEGER);
INSERT INTO PDReceiptD (ID, IDGRDocType, SourceDocNo, DocDate, DealDate, DocState, DealState, IDGRCompany, IDPartner, IDGRCurrency,
  ExchangeRate, IDGRPriceList, IDDRStore, IDGRTax, TotalAmount, TotalAmountBase)
  VALUES (3, 1, 'R-1', '2026-11-15', '2026-11-15', '', '', 1, 1, 1, 0, 0, 1, 1, 0, 0);
INSERT INTO DDStoreDRow (ID, IDDoc, IDGRArticle, Name, ArticleType, CompletionType, IDGRUnit, Quantity, BaseQuantity, Amount, IDGRTax, IDReceiverStore)
  VALUES (20, 3, 1, 'Ball pen', 'G', '', 1, 3, 3, 0, 1, 1), (21, 3, 1, 'Ball pen', 'G', '', 1, 5, 5, 0, 1, 1);

-- Every document, as the scripts look documents up.
CREATE VIEW GDocument AS SELECT ID, 'SDInvoice' AS RefType, 'SDInvoice' AS DocName, SourceDocNo, DocDate, DealDate, DocState,
  IDGRCompany, IDPartner, IDGRCurrency, ExchangeRate, ExchangeRateRef, TotalAmount, TotalAmountBase FROM SDInvoice
  UNION ALL SELECT ID, 'SDConsignmD', 'SDConsignmD', SourceDocNo, DocDate, DealDate, DocState, IDGRCompany, IDPartner, IDGRCurrency,
  ExchangeRate, ExchangeRateRef, TotalAmount, TotalAmountBase FROM SDConsignmD
  UNION ALL SELECT ID, 'PDReceiptD', 'PDReceiptD', SourceDocNo, DocDate, DealDate, DocState, IDGRCompany, IDPartner, IDGRCurrency,
  ExchangeRate, ExchangeRateRef, TotalAmount, TotalAmountBase FROM PDReceiptD;
-- Files: the document's own file (IDSAFFile) and its comment rows (GRCommentFiles) of a file type.
CREATE TABLE SAFFile (ID INTEGER PRIMARY KEY, Name TEXT, FileName TEXT, FilePath TEXT, FileData BLOB);
CREATE TABLE GRCommentType (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, SAFIndex TEXT COLLATE NOCASE, isfile INTEGER);
CREATE TABLE GRCommentFiles (ID INTEGER PRIMARY KEY, IDDoc INTEGER, idgrcommenttype INTEGER, IDSAFFile INTEGER DEFAULT 0, FileLink TEXT, Name TEXT);
INSERT INTO GRCommentType VALUES (1, 'FILE', 'SAFFail', 1), (2, 'NOTE', 'Note', 0);
INSERT INTO SAFFile VALUES (1, 'invoice.pdf', 'invoice.pdf', '/scans/invoice.pdf', X'255044462D'), (2, 'delivery.pdf', 'delivery.pdf', '/scans/delivery.pdf', X'2550');
UPDATE SDInvoice SET IDSAFFile = 1 WHERE ID = 1;
INSERT INTO GRCommentFiles VALUES (1, 1, 1, 2, '', 'Delivery note');

-- The stock report that the host builds on request (Execute "MakeReport").
CREATE TABLE DPInventoryB (ID INTEGER PRIMARY KEY, Documents INTEGER, ReservedD INTEGER, PreReservedD INTEGER, GRArticleIDs TEXT);
CREATE TABLE DPInventoryBRow (ID INTEGER PRIMARY KEY, IDDPInventoryB INTEGER, IDGRArticle INTEGER, IDDRStore INTEGER, TotalQuantity DECIMAL,
  PreReservedQuantity DECIMAL);

-- Reports, penalty rows of invoices, and the host's log.
CREATE TABLE GRReport (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, SAFType TEXT COLLATE NOCASE);
CREATE TABLE SDInvoiceRowPenalty (ID INTEGER PRIMARY KEY, IDSDInvoiceRow INTEGER, IDSourceDoc INTEGER, PenaltyDate DATETIME, Amount DECIMAL);
CREATE TABLE SAFLog (ID INTEGER PRIMARY KEY, TS DATETIME, Action INTEGER, Description TEXT, SAFType TEXT, RecID INTEGER, Name TEXT, IDSAFUser INTEGER);
INSERT INTO GRReport VALUES (1, 'INVOICE', 'SDInvoice'), (2, 'PREPAY', 'SDInvoice');
INSERT INTO GRCompContPerson VALUES (1, 2, 'Ann Acme', 'C100=3012', 1, 1), (2, 2, 'Bob Acme', 'C200=2001', 0, 1);

-- Payments against documents, which document was made from which, and the accounting years.
CREATE TABLE VDVoucherRow (ID INTEGER PRIMARY KEY, IDDoc INTEGER, IDSourceDoc INTEGER, AmountBase DECIMAL);
CREATE TABLE GDocRel (ID INTEGER PRIMARY KEY, PrevDocName TEXT COLLATE NOCASE, IDPrevDoc INTEGER, NextDocName TEXT COLLATE NOCASE, IDNextDoc INTEGER);
CREATE TABLE BRAccountingYear (ID INTEGER PRIMARY KEY, AccYearBegin DATETIME);
INSERT INTO BRAccountingYear VALUES (1, '2025-01-01'), (2, '2026-01-01');
