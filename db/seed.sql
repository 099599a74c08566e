-- What a first login, the master page and the home page need: the company list entry, head office
-- branch 000, the manager user (password 'manager', stored with aes_encrypt and the key literal that
-- LoginForm decrypts with), role 1, the general settings, the five dimensions, the company profile,
-- a department and the main warehouse. The menu and role 1's access rows are in db/menu.sql.
-- Safe to load again: rows that exist are left alone.
-- Load with the mariadb client after db/schema.sql: mariadb < db/seed.sql

USE QCommon;

INSERT INTO company (companyName, databaseName, isActive)
SELECT 'BeldeTix', 'beldetix', 1 FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM company WHERE databaseName = 'beldetix');

USE beldetix;

-- branch 000 is head office: it sees all branches
INSERT IGNORE INTO branch (brCode, brnme, Type) VALUES ('000', 'Head Office', 'HO');

INSERT IGNORE INTO department (DepartmentCode, departmentName, isactive, dtAdded, addedByUser)
VALUES ('ADMIN', 'Administration', 1, now(), 'manager');

-- 'WHSEMAIN' is the warehouse code the code itself writes (the delivery form's AddItem)
INSERT IGNORE INTO warehouse (warehouseCode, warehouseName, isMain, isactive, clearingWhse, dtAdded, addedByUser)
VALUES ('WHSEMAIN', 'Main Warehouse', 1, 1, 'N', now(), 'manager');

-- the local currency: the document forms select 'PHP' (generalsettings.currencyCode falls back to it)
INSERT INTO currencies (currencyCode, currencyName, isactive, dtAdded, addedByUser)
SELECT 'PHP', 'Philippine Peso', 1, now(), 'manager' FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM currencies WHERE currencyCode = 'PHP');

INSERT IGNORE INTO roles (roleID, roleName, isActive, dtAdded, addedByUser)
VALUES (1, 'Administrator', 1, now(), 'manager');
-- the roles the service pages pick people by: technicians (roles 2 and 7, TeamForm) and drivers (role 16,
-- ServiceIteneraryForm and PlateNoForm)
INSERT IGNORE INTO roles (roleID, roleName, isActive, dtAdded, addedByUser)
VALUES (2, 'Technician', 1, now(), 'manager'), (7, 'Senior Technician', 1, now(), 'manager'), (16, 'Driver', 1, now(), 'manager');

INSERT INTO users (usercd, usernm, pswrd, brcode, departmentCode, roleID, admin, inactive, defaultWarehouse)
SELECT 'manager', 'Manager', aes_encrypt('manager', 'YOUR_ENCRYPTION_KEY'), '000', 'ADMIN', 1, 1, 0, 'WHSEMAIN' FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM users WHERE usercd = 'manager');

-- the values LoginForm uses when generalsettings is empty
INSERT INTO generalsettings (QFormatQty, QFormatPrice, QFormatPercent, FilterFRGN, FilterWHSE, ForcedPickAndPack,
    GoodsIssueShowPriceGlaccount, GRPOShowAddItem, GRPOShowPrice, DELShowAddItem, DELShowPrice, GRShowPriceGlaccount,
    HasSOTagging, SOAllowZeroDoc, ReturnAllowSerialWithNoHistory, PickAndPackSelectAllWrhse, CustomerCodeAutoIncrement,
    GRPORequireUpload, rolenumfortech, grpopaidonly, customSOTagging, CopyFromSOinARI)
SELECT '{0:###,##0.00}', '{0:###,##0.00}', '{0:###,##0.00}', 'N', 'N', 'N',
    'Y', 'Y', 'Y', 'N', 'N', 'Y',
    'N', 'Y', 'Y', 'Y', 'N',
    'N', '0', 'N', 'N', 'N' FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM generalsettings);

-- DimensionForm and the document forms find the dimensions by these names; Dimension 1, whose box DimensionForm keeps disabled, starts active
INSERT IGNORE INTO dimension (dimcode, dimName, DimDesc, dimActive) VALUES
(1, 'Dimension 1', 'Dimension 1', 1),
(2, 'Dimension 2', 'Dimension 2', 0),
(3, 'Dimension 3', 'Dimension 3', 0),
(4, 'Dimension 4', 'Dimension 4', 0),
(5, 'Dimension 5', 'Dimension 5', 0);

-- the company profile: Site.Master shows its name, CompanyForm edits it
INSERT INTO company (code, name, address1, address2, address3, tinNo, accreditationNo, busstyle, providerName,
    providerAddress, providerTIN, providerAccreditationNo, providerPTUNo)
SELECT '001', 'BeldeTix', '', '', '', '', '', '', '', '', '', '', '' FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM company);

-- One print layout per document module with a print link (the Print dropdown of its form lists the
-- active layouts of its module and document type 'I' (Item); the link passes m=<moduleID>, the id
-- the form's code names: the goods issue form's links pass 31). PrintReportForm runs spName with the
-- document number. reportType 'L' has one parameter; the sales order procedure takes two ('R').
-- Authored SYSTEM, so ReportLayoutForm shows them read-only. The .rpt files are not shipped: the
-- Crystal stand-in lists the rows of the procedure.
INSERT INTO rptlout (layoutName, moduleID, author, reportType, docType, spName, crystalReportName, crystalPath,
    isActive, dtAdded, addedByUser)
SELECT v.layoutName, v.moduleID, 'SYSTEM', v.reportType, 'I', v.spName, v.crystalReportName, v.crystalPath, 1, now(), 'manager'
FROM (
    SELECT 'Sales Quotation' AS layoutName, '33' AS moduleID, 'L' AS reportType, 'rpt_SalesQuotation' AS spName, 'SalesQuotationReport' AS crystalReportName, '~/Reports/Sales/SalesQuotationReport.rpt' AS crystalPath
    UNION ALL SELECT 'Sales Order', '34', 'R', 'SalesOrderItem_Report_V2', 'SalesOrderReport', '~/Reports/Sales/SalesOrderReport.rpt'
    UNION ALL SELECT 'Delivery Receipt', '35', 'L', 'rpt_Delivery', 'DeliveryReceipt', '~/Reports/Sales/DeliveryReceipt.rpt'
    UNION ALL SELECT 'Dispatch', '14', 'L', 'rpt_Dispatch', 'DispatchReport', '~/Reports/Sales/DispatchReport.rpt'
    UNION ALL SELECT 'Pick List', '63', 'L', 'rpt_PickList', 'PickListReport', '~/Reports/Sales/PickListReport.rpt'
    UNION ALL SELECT 'A/R Invoice', '39', 'L', 'rpt_ARInvoice', 'ARInvoiceReport', '~/Reports/Sales/ARInvoiceReport.rpt'
    UNION ALL SELECT 'A/R Reserve Invoice', '58', 'L', 'rpt_ARInvoice', 'ARReserveInvoiceReport', '~/Reports/Sales/ARReserveInvoiceReport.rpt'
    UNION ALL SELECT 'A/R Down Payment Invoice', '16', 'L', 'rpt_ARDownPaymentInvoice', 'ARDownpaymentInvoiceReport', '~/Reports/Sales/ARDownpaymentInvoiceReport.rpt'
    UNION ALL SELECT 'A/R Credit Memo', '60', 'L', 'rpt_ARCreditMemo', 'ARCreditMemoReport', '~/Reports/Sales/ARCreditMemoReport.rpt'
    UNION ALL SELECT 'Sales Return', '36', 'L', 'rpt_SalesReturn', 'SalesReturnReport', '~/Reports/Sales/SalesReturnReport.rpt'
    UNION ALL SELECT 'Lay-Away Invoice', '17', 'L', 'rpt_ARInvoice', 'LayawayReport', '~/Reports/Sales/LayawayReport.rpt'
    UNION ALL SELECT 'Purchase Order', '23', 'L', 'rpt_PurchaseOrder', 'PurchaseOrderReport', '~/Reports/Purchasing/PurchaseOrderReport.rpt'
    UNION ALL SELECT 'Goods Receipt PO', '24', 'L', 'rpt_GRPO', 'GRPOReport', '~/Reports/Purchasing/GRPOReport.rpt'
    UNION ALL SELECT 'Goods Return', '25', 'L', 'rpt_GoodsReturn', 'ReturnSlipReport', '~/Reports/Purchasing/ReturnSlipReport.rpt'
    UNION ALL SELECT 'A/P Reserve Invoice', '53', 'L', 'rpt_APInvoice', 'APReserveInvoiceReport', '~/Reports/Purchasing/APReserveInvoiceReport.rpt'
    UNION ALL SELECT 'A/P Down Payment Invoice', '52', 'L', 'rpt_APDownPaymentInvoice', 'APDownpaymentInvoiceReport', '~/Reports/Purchasing/APDownpaymentInvoiceReport.rpt'
    UNION ALL SELECT 'A/P Invoice', '40', 'L', 'rpt_APInvoice', 'APInvoiceReport', '~/Reports/Purchasing/APInvoiceReport.rpt'
    UNION ALL SELECT 'A/P Credit Memo', '54', 'L', 'rpt_APCreditMemo', 'APCreditMemoReport', '~/Reports/Purchasing/APCreditMemoReport.rpt'
    UNION ALL SELECT 'Goods Issue', '31', 'L', 'rpt_GoodsIssue', 'GoodsIssue', '~/Reports/Inventory/GoodsIssue.rpt'
    UNION ALL SELECT 'Goods Receipt', '32', 'L', 'rpt_GoodsReceipt', 'Goodsreceipt', '~/Reports/Inventory/Goodsreceipt.rpt'
    UNION ALL SELECT 'Inventory Transfer', '66', 'L', 'rpt_InventoryTransfer', 'InventoryTransfer', '~/Reports/Inventory/InventoryTransfer.rpt'
    UNION ALL SELECT 'Transfer Out', '30', 'L', 'rpt_TransferOut', 'TransferOut', '~/Reports/Inventory/TransferOut.rpt'
    UNION ALL SELECT 'Transfer In', '28', 'L', 'rpt_TransferIn', 'TransferIn', '~/Reports/Inventory/TransferIn.rpt'
    UNION ALL SELECT 'Parent Production Order', '74', 'L', 'rpt_ParentProductionOrder', 'ParentProductionOrderReport', '~/Reports/Production/ParentProductionOrderReport.rpt'
    UNION ALL SELECT 'Incoming Payment', '45', 'L', 'IncomingPayment', 'incomingpayment', '~/Reports/Banking/IncomingPaymentReport.rpt'
    UNION ALL SELECT 'Outgoing Payment', '46', 'L', 'rpt_OutgoingPayment', 'OutgoingPaymentReport', '~/Reports/Banking/OutgoingPaymentReport.rpt'
) v
WHERE NOT EXISTS (SELECT 1 FROM rptlout r WHERE r.moduleID = v.moduleID AND r.spName = v.spName);

-- customers: a customer group (CustomerForm lists the groups with no placeholder) and the cities and zip
-- codes of the city autocomplete (CustomerForm, CustomerAddressForm); no page maintains these tables
INSERT INTO customergroup (groupCode, groupname, isactive)
SELECT '100', 'Customers', 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM customergroup);
INSERT INTO city (cityCode, cityName, isActive, provinceCode, ProvinceName, RegionCode, RegionName)
SELECT * FROM (SELECT 'MNL', 'Manila', 1, 'MM', 'Metro Manila', 'NCR', 'National Capital Region' UNION ALL
    SELECT 'QZN', 'Quezon City', 1, 'MM', 'Metro Manila', 'NCR', 'National Capital Region' UNION ALL
    SELECT 'MKT', 'Makati', 1, 'MM', 'Metro Manila', 'NCR', 'National Capital Region' UNION ALL
    SELECT 'CEB', 'Cebu City', 1, 'CEB', 'Cebu', 'VII', 'Central Visayas' UNION ALL
    SELECT 'DVO', 'Davao City', 1, 'DVS', 'Davao del Sur', 'XI', 'Davao Region') c
WHERE NOT EXISTS (SELECT 1 FROM city);
INSERT INTO zip (cityCode, name, zipcode, zipid)
SELECT * FROM (SELECT 'MNL', 'Ermita', '1000', 1 UNION ALL SELECT 'MNL', 'Quiapo', '1001', 2 UNION ALL
    SELECT 'MNL', 'Intramuros', '1002', 3 UNION ALL SELECT 'QZN', 'Diliman', '1101', 4 UNION ALL
    SELECT 'MKT', 'Makati CBD', '1226', 5 UNION ALL SELECT 'CEB', 'Cebu City', '6000', 6 UNION ALL
    SELECT 'DVO', 'Davao City', '8000', 7) z
WHERE NOT EXISTS (SELECT 1 FROM zip);

-- a small chart of accounts: the GL account searches, the payment forms (cash, cheque and bank
-- accounts are Finanse = 'Y'), other tenders and journal entries pick from it
INSERT INTO oact (acctCode, acctName, Finanse, Postable, validFor)
SELECT z.* FROM (SELECT '10100' AS acctCode, 'Cash on Hand' AS acctName, 'Y' AS Finanse, 'Y' AS Postable, 'N' AS validFor UNION ALL
    SELECT '10200', 'Cash in Bank', 'Y', 'Y', 'N' UNION ALL SELECT '10300', 'Cheques on Hand', 'Y', 'Y', 'N' UNION ALL
    SELECT '11000', 'Accounts Receivable', 'N', 'Y', 'N' UNION ALL SELECT '11500', 'Credit Card Receivable', 'N', 'Y', 'N' UNION ALL
    SELECT '12000', 'Input VAT', 'N', 'Y', 'N' UNION ALL SELECT '20000', 'Accounts Payable', 'N', 'Y', 'N' UNION ALL
    SELECT '21000', 'Output VAT', 'N', 'Y', 'N' UNION ALL SELECT '21500', 'Withholding Tax Payable', 'N', 'Y', 'N' UNION ALL
    SELECT '40000', 'Sales', 'N', 'Y', 'N' UNION ALL SELECT '50000', 'Cost of Sales', 'N', 'Y', 'N' UNION ALL
    SELECT '60000', 'Operating Expenses', 'N', 'Y', 'N') z
WHERE NOT EXISTS (SELECT 1 FROM oact o WHERE o.acctCode = z.acctCode);

-- the banks that cheques are drawn on and deposits go to
INSERT INTO banks (BankID, bankcode, bankName, isActive)
SELECT z.* FROM (SELECT 1 AS BankID, 'FB' AS bankcode, 'First Bank' AS bankName, 1 AS isActive UNION ALL
    SELECT 2, 'SB', 'Second Bank', 1) z
WHERE NOT EXISTS (SELECT 1 FROM banks b WHERE b.bankcode = z.bankcode);

-- the cost center types CostCenterForm offers
INSERT INTO costcentertype (typeCode, typeName, isactive)
SELECT z.* FROM (SELECT 'DEPT' AS typeCode, 'Department' AS typeName, 1 AS isactive UNION ALL
    SELECT 'PROJ', 'Project', 1) z
WHERE NOT EXISTS (SELECT 1 FROM costcentertype t WHERE t.typeCode = z.typeCode);

-- the branches and accounts of the banks (BankHouse): OutgoingPaymentForm picks a cheque's branch and account
INSERT INTO bankhouse (bankCode, branch, account, isActive)
SELECT z.* FROM (SELECT 'FB' AS bankCode, 'Main' AS branch, '001-000111-1' AS account, 1 AS isActive UNION ALL
    SELECT 'SB', 'Main', '002-000222-2', 1) z
WHERE NOT EXISTS (SELECT 1 FROM bankhouse h WHERE h.bankCode = z.bankCode AND h.branch = z.branch);

-- the problem types and service call types a service call picks from (ServiceCallForm)
INSERT INTO problemtype (prblmTypID, name, isactive)
SELECT z.* FROM (SELECT 1 AS prblmTypID, 'Hardware' AS name, 1 AS isactive UNION ALL
    SELECT 2, 'Software', 1 UNION ALL SELECT 3, 'Preventive Maintenance', 1) z
WHERE NOT EXISTS (SELECT 1 FROM problemtype p WHERE p.prblmTypID = z.prblmTypID);
INSERT INTO servicecalltype (servcallTypID, Name, isActive)
SELECT z.* FROM (SELECT 1 AS servcallTypID, 'Repair' AS Name, 1 AS isActive UNION ALL
    SELECT 2, 'Installation', 1 UNION ALL SELECT 3, 'Inspection', 1) z
WHERE NOT EXISTS (SELECT 1 FROM servicecalltype t WHERE t.servcallTypID = z.servcallTypID);

-- the goods receipt and goods issue types (GoodsReceiptForm, GoodsIssueForm): a document is posted with a
-- type, whose G/L account its lines take
INSERT INTO goodsreceipttype (typeCode, typename, glaccount, isActive)
SELECT 'ADJ', 'Stock Adjustment', '50000', 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM goodsreceipttype WHERE typeCode = 'ADJ');
INSERT INTO goodsissuetype (typeCode, typename, glaccount, isActive)
SELECT 'ADJ', 'Stock Adjustment', '50000', 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM goodsissuetype WHERE typeCode = 'ADJ');

-- the plant and shift of production orders and parent production orders (ProductionOrderForm, motherPOForm)
INSERT INTO q_plant (plantcode, plantName) SELECT 'Main', 'Main Plant' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM q_plant WHERE plantcode = 'Main');
INSERT INTO shift (shiftID, shiftName) SELECT 1, 'Day Shift' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM shift WHERE shiftID = 1);

-- the reason a sales quotation's or order's open lines are closed with (Close Document)
INSERT INTO soclosing (code, name) SELECT 'Cancelled', 'Cancelled by the customer' FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM soclosing WHERE code = 'Cancelled');

-- the stage a sales opportunity takes (SalesOpportunityForm)
INSERT INTO opportunitystage (Num, Descript, StepId) SELECT 1, 'Lead', 1 FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM opportunitystage WHERE Num = 1);

-- the names of the transaction codes the pages write into the stock card (AuditTrailPerSerialForm reads
-- them, with a trailing X dropped), and those of the other stock movements
INSERT INTO transmaster (transCode, transName)
SELECT z.* FROM (SELECT 'IP' AS transCode, 'Cash Sales' AS transName UNION ALL
    SELECT 'EC', 'Exchange' UNION ALL SELECT 'TO', 'Transfer Out' UNION ALL SELECT 'TI', 'Transfer In' UNION ALL
    SELECT 'GR', 'Goods Receipt' UNION ALL SELECT 'GI', 'Goods Issue') z
WHERE NOT EXISTS (SELECT 1 FROM transmaster t WHERE t.transCode = z.transCode);
