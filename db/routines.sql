-- BeldeTix stored procedures, in the company database.
-- The pages call them with CommandType.StoredProcedure and bind the parameters by name
-- (without @; MySql.Data also matches a name that the caller spells with @), so each IN
-- parameter is named as its caller binds it. Dates arrive as the text of the pages' date boxes
-- (yyyy/MM/dd); an empty date, and 'All'/'all'/'' in a filter, mean no filter, as on the list
-- page that hands the values on.
-- Load with the mariadb client: mariadb < db/routines.sql
USE beldetix;

DELIMITER $$

-- ---------------------------------------------------------------------------------------------
-- Report pages (Crystal reports filled from the first result set)
-- ---------------------------------------------------------------------------------------------

-- CustomerVendorListReportForm: Session("reportype") is "Customers" (CustomerListForm) or
-- "Vendors" (VendorListForm); the active business partners of that kind.
DROP PROCEDURE IF EXISTS CustomerVendorList$$
CREATE PROCEDURE CustomerVendorList(IN reportype VARCHAR(20))
BEGIN
    IF reportype = 'Vendors' THEN
        SELECT 'Vendors' AS reportType, v.code, v.vendorname AS name,
               IFNULL(v.address,'') AS address, IFNULL(v.tinNo,'') AS tinNo,
               IFNULL(v.mobileNo,'') AS contactNo, IFNULL(v.email,'') AS email,
               IFNULL(v.paymentTerms,'') AS paymentTerms, IFNULL(v.currencyCode,'') AS currencyCode
          FROM vendor v
         WHERE v.isActive = 1
         ORDER BY v.code DESC;
    ELSE
        SELECT 'Customers' AS reportType, c.code, c.customerName AS name,
               IFNULL(c.address,'') AS address, IFNULL(c.tinNo,'') AS tinNo,
               IFNULL(c.mobileNo,'') AS contactNo, IFNULL(c.email,'') AS email,
               IFNULL(c.paymentTerms,'') AS paymentTerms, IFNULL(c.currencyCode,'') AS currencyCode
          FROM customer c
         WHERE c.isActive = 1
         ORDER BY c.customerName ASC;
    END IF;
END$$

-- DeliveryReport (from DeliveryListRForm): the deliveries of the date range, one row per line.
DROP PROCEDURE IF EXISTS DeliveryListReport$$
CREATE PROCEDURE DeliveryListReport(IN vdtFrom VARCHAR(30), IN vdtTo VARCHAR(30))
BEGIN
    DECLARE dFrom DATE DEFAULT DATE(NULLIF(TRIM(vdtFrom),''));
    DECLARE dTo DATE DEFAULT DATE(NULLIF(TRIM(vdtTo),''));
    SELECT DATE_FORMAT(A.transDate,'%Y/%m/%d') AS transDate, A.transNo, IFNULL(A.drNo,'') AS drNo,
           IFNULL(A.customercode,'') AS customerCode, IFNULL(C.customerName,'') AS customerName,
           IFNULL(A.status,'') AS status, IFNULL(B.basedTransNo,'') AS SONo,
           B.itemcd, B.itemnm, B.qty, B.UoMCode, B.unitprice, B.lineTotalLocal
      FROM deliveryh A
      LEFT JOIN deliveryl B ON A.transNo = B.transno
      LEFT JOIN customer C ON A.customercode = C.code
     WHERE A.delID IS NOT NULL
       AND (dFrom IS NULL OR dTo IS NULL OR DATE(A.transDate) BETWEEN dFrom AND dTo)
     ORDER BY A.transDate, A.transNo;
END$$

-- GRPOReport (from GRPOListForm): goods receipt POs by date range, document type and status.
DROP PROCEDURE IF EXISTS GRPOReport$$
CREATE PROCEDURE GRPOReport(IN vdtFrom VARCHAR(30), IN vdtTo VARCHAR(30), IN vdocType VARCHAR(30), IN vStatus VARCHAR(30))
BEGIN
    DECLARE dFrom DATE DEFAULT DATE(NULLIF(TRIM(vdtFrom),''));
    DECLARE dTo DATE DEFAULT DATE(NULLIF(TRIM(vdtTo),''));
    SELECT DATE_FORMAT(h.transDate,'%Y/%m/%d') AS transDate, h.transNo, h.docType,
           IFNULL(h.receivingSlip,'') AS receivingSlip, IFNULL(h.PurchaseOrderReference,'') AS PurchaseOrderReference,
           h.vendorcode, IFNULL(v.vendorname,'') AS vendorname, IFNULL(h.status,'') AS status,
           IFNULL(l.basedTransNo,'') AS PO_Ref, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitPrice,
           l.lineTotalLocal, h.totalPaymentDue
      FROM grpoh h
      LEFT JOIN grpol l ON h.transNo = l.transno
      LEFT JOIN vendor v ON h.vendorcode = v.code
     WHERE h.grpoID IS NOT NULL
       AND (dFrom IS NULL OR dTo IS NULL OR DATE(h.transDate) BETWEEN dFrom AND dTo)
       AND (IFNULL(vdocType,'') IN ('','All') OR h.docType = vdocType)
       AND (IFNULL(vStatus,'') IN ('','All') OR h.status = vStatus)
     ORDER BY h.transDate, h.transNo;
END$$

-- InventoryAgingReport (from InventoryAging): the serials of the branch with their age in days,
-- as InventoryAging lists them.
DROP PROCEDURE IF EXISTS InventoryAgingReport$$
CREATE PROCEDURE InventoryAgingReport(IN vwarehouse VARCHAR(50), IN vitemgrp VARCHAR(50), IN vbrcode VARCHAR(20))
BEGIN
    SELECT b.itmnme, e.qty, f.description, a.serialNo, d.warehouseName,
           DATE_FORMAT(a.dtAdded,'%M %d, %Y') AS dtAdded,
           FLOOR(TIMESTAMPDIFF(DAY, a.dtAdded, NOW())) AS Age
      FROM serialtrans a
      LEFT JOIN item b ON a.itemcode = b.itmcode
      LEFT JOIN itembranch c ON a.itemcode = c.itemcode
      LEFT JOIN warehouse d ON c.warehouse = d.warehouseCode
      LEFT JOIN grpol e ON e.itemcd = a.itemcode
      LEFT JOIN itemgroup f ON f.code = b.itmsgrpcod
     WHERE e.qty IS NOT NULL
       AND c.brcode = vbrcode
       AND (IFNULL(vwarehouse,'') IN ('','All') OR c.warehouse = vwarehouse)
       AND (IFNULL(vitemgrp,'') IN ('','All') OR b.itmsgrpcod = vitemgrp)
     GROUP BY a.serialNo
     ORDER BY Age;
END$$

-- InventoryReportPosting (from ReportInventoryPostingList): the stock movements of one item.
DROP PROCEDURE IF EXISTS InventoryReportPosting$$
CREATE PROCEDURE InventoryReportPosting(IN vitemCode VARCHAR(50), IN vdateFrom VARCHAR(30), IN vdateTo VARCHAR(30))
BEGIN
    DECLARE dFrom DATE DEFAULT DATE(NULLIF(TRIM(vdateFrom),''));
    DECLARE dTo DATE DEFAULT DATE(NULLIF(TRIM(vdateTo),''));
    SELECT DATE_FORMAT(invm.dtAdded,'%M %d, %Y') AS postingdate, invm.fromModule AS Document,
           invm.transno, invm.warehouseCode, itm.inventoryUoM,
           CASE WHEN invm.InQty = 0 THEN invm.OutQty ELSE invm.InQty END AS Qty,
           invm.InQty, invm.OutQty, invm.beginQty, invm.endQty, invm.unitPrice AS priceAfterDesc,
           invm.endQty AS Balance, invm.itemcode, itm.itmnme AS itemname
      FROM inventorymovement invm
      LEFT JOIN item itm ON itm.itmcode = invm.itemcode
     WHERE invm.itemcode = IFNULL(vitemCode,'')
       AND (dFrom IS NULL OR dTo IS NULL OR DATE(invm.dtAdded) BETWEEN dFrom AND dTo)
     ORDER BY invm.id;
END$$

-- ReportInventory (from InventoryReport): stock movements with the partner and the warehouses
-- of each document, one row per item, document and warehouse.
DROP PROCEDURE IF EXISTS InventoryReportCav$$
CREATE PROCEDURE InventoryReportCav(IN vdtFrom VARCHAR(30), IN vdtTo VARCHAR(30), IN vitmcd VARCHAR(50), IN vitmgrp VARCHAR(50), IN vwrhse VARCHAR(50))
BEGIN
    DECLARE dFrom DATE DEFAULT DATE(NULLIF(TRIM(vdtFrom),''));
    DECLARE dTo DATE DEFAULT DATE(NULLIF(TRIM(vdtTo),''));
    SELECT A.itemcode, A.itemname,
           CASE WHEN IFNULL(v.vendorname,'') <> '' THEN v.vendorname
                WHEN IFNULL(cust.customername,'') <> '' THEN cust.customername
                ELSE '' END AS VendorCustomerName,
           wfrom.warehouseName AS warehouseNameFrom, wto.warehouseName AS warehouseNameTO,
           CASE WHEN A.InQty = 0 THEN CONCAT('-', A.OutQty) ELSE A.InQty END AS QTY,
           A.fromModule, A.transNo, A.InQty, A.OutQty, A.warehouseCode, A.beginQty, A.endQty,
           DATE_FORMAT(A.dtAdded,'%Y-%m-%d') AS dtAdded
      FROM inventorymovement A
      LEFT JOIN item B ON A.itemcode = B.itmcode
      LEFT JOIN (SELECT CASE WHEN IFNULL(grp.vendorcode,'') <> '' THEN grp.vendorcode
                             WHEN IFNULL(aph.vendorcode,'') <> '' THEN aph.vendorcode
                             WHEN IFNULL(gret.vendorcode,'') <> '' THEN gret.vendorcode
                             WHEN IFNULL(apcm.vendorcode,'') <> '' THEN apcm.vendorcode
                             WHEN IFNULL(delh.customercode,'') <> '' THEN delh.customercode
                             WHEN IFNULL(reth.customercode,'') <> '' THEN reth.customercode
                             WHEN IFNULL(invh.customercode,'') <> '' THEN invh.customercode
                             WHEN IFNULL(arcm.customercode,'') <> '' THEN arcm.customercode
                             ELSE '' END AS customerVendorName,
                        CASE WHEN IFNULL(tr.fromWarehouse,'') <> '' THEN tr.fromWarehouse
                             WHEN IFNULL(tout.fromWarehouse,'') <> '' THEN tout.fromWarehouse
                             WHEN IFNULL(gi.fromwarehouse,'') <> '' THEN gi.fromwarehouse
                             ELSE '' END AS fromwarehouse,
                        CASE WHEN IFNULL(tr.toWarehouse,'') <> '' THEN tr.toWarehouse
                             WHEN IFNULL(tout.toWarehouse,'') <> '' THEN tout.toWarehouse
                             WHEN IFNULL(gr.toWarehouse,'') <> '' THEN gr.toWarehouse
                             ELSE '' END AS toWarehouse,
                        inv.transno
                   FROM inventorymovement inv
                   LEFT JOIN grpoh grp ON grp.transNo = inv.transno
                   LEFT JOIN apinvoiceh aph ON aph.transNo = inv.transno
                   LEFT JOIN goodsreturnh gret ON gret.transNo = inv.transno
                   LEFT JOIN apcreditmemoh apcm ON apcm.transNo = inv.transno
                   LEFT JOIN deliveryh delh ON delh.transNo = inv.transno
                   LEFT JOIN returnh reth ON reth.transNo = inv.transno
                   LEFT JOIN invoiceh invh ON invh.transNo = inv.transno
                   LEFT JOIN arcreditmemoh arcm ON arcm.transNo = inv.transno
                   LEFT JOIN trinh tr ON tr.transno = inv.transno
                   LEFT JOIN trout tout ON tout.transno = inv.transno
                   LEFT JOIN gissueh gi ON gi.transno = inv.transno
                   LEFT JOIN greceipth gr ON gr.transno = inv.transno) AS vnd ON vnd.transno = A.transno
      LEFT JOIN vendor v ON vnd.customerVendorName = v.code
      LEFT JOIN customer cust ON vnd.customerVendorName = cust.code
      LEFT JOIN warehouse wfrom ON wfrom.warehouseCode = vnd.fromwarehouse
      LEFT JOIN warehouse wto ON wto.warehouseCode = vnd.toWarehouse
     WHERE A.id IS NOT NULL
       AND (IFNULL(vitmcd,'') IN ('','All') OR A.itemcode = vitmcd)
       AND (dFrom IS NULL OR dTo IS NULL OR DATE(A.dtAdded) BETWEEN dFrom AND dTo)
       AND (IFNULL(vitmgrp,'') IN ('','All') OR B.itmsgrpcod = vitmgrp)
       AND (IFNULL(vwrhse,'') IN ('','All') OR A.warehouseCode = vwrhse)
     GROUP BY A.itemcode, A.transNo, A.warehouseCode
     ORDER BY A.id ASC;
END$$

-- ReportPO (from PurchaseOrderReportForm): purchase orders by date range, document type and
-- status, one row per line (a draft shows its draft number).
DROP PROCEDURE IF EXISTS PurchaseOrder_Report$$
CREATE PROCEDURE PurchaseOrder_Report(IN vdtFrom VARCHAR(30), IN vdtTo VARCHAR(30), IN vdocType VARCHAR(30), IN vStatus VARCHAR(30))
BEGIN
    DECLARE dFrom DATE DEFAULT DATE(NULLIF(TRIM(vdtFrom),''));
    DECLARE dTo DATE DEFAULT DATE(NULLIF(TRIM(vdtTo),''));
    SELECT (CASE p.status WHEN 'Draft' THEN p.draftNo ELSE p.transNo END) AS transNo,
           DATE_FORMAT(p.transDate,'%m/%d/%Y') AS transDate, IFNULL(p.doctype,'') AS doctype,
           p.vendorcode, IFNULL(v.vendorname,'') AS supplier, IFNULL(p.status,'') AS status,
           IFNULL((CASE p.approvalStat WHEN 1 THEN 'Pending' WHEN 2 THEN 'Approved'
                   WHEN 3 THEN 'Rejected' WHEN 4 THEN 'For Edit' ELSE '' END),'') AS approvalStat,
           l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxAmount, l.lineTotalLocal,
           p.totalPaymentDue, IFNULL(p.addedByUser,'') AS addedByUser
      FROM purchaseorderh p
      LEFT JOIN purchaseorderl l ON l.transno IN (p.transNo, p.draftNo)
      LEFT JOIN vendor v ON p.vendorcode = v.code
     WHERE (IFNULL(vStatus,'') IN ('','All') OR p.status = vStatus)
       AND (IFNULL(vdocType,'') IN ('','All') OR p.doctype = vdocType)
       AND (dFrom IS NULL OR dTo IS NULL OR DATE(p.transDate) BETWEEN dFrom AND dTo)
     ORDER BY p.transDate, transNo;
END$$

-- StoreReportInventory (from StoreInventoryReport): stock on hand per item, serial and
-- warehouse from the receipts and transfers in, up to the date given.
DROP PROCEDURE IF EXISTS StoreInventoryReport$$
CREATE PROCEDURE StoreInventoryReport(IN vdtFrom VARCHAR(30), IN vitmcd VARCHAR(50), IN vwrhse VARCHAR(50))
BEGIN
    DECLARE dAsOf DATE DEFAULT DATE(NULLIF(TRIM(vdtFrom),''));
    SELECT A.transno, A.itemcode, A.itemname,
           CASE WHEN C.serialNo IS NULL THEN D.onHand ELSE C.remQty END AS endQty,
           C.serialNo, B.warehouseName, A.dtAdded
      FROM itembranch D
      LEFT JOIN inventorymovement A ON A.itemcode = D.itemcode AND A.warehouseCode = D.warehouse
     INNER JOIN warehouse B ON A.warehouseCode = B.warehouseCode
      LEFT JOIN osri C ON C.itemcode = A.itemcode AND C.warehouseCode = A.warehouseCode AND C.remQty > 0
     WHERE A.id IS NOT NULL
       AND (IFNULL(vitmcd,'') IN ('','All') OR A.itemcode = vitmcd)
       AND (IFNULL(vwrhse,'') IN ('','All') OR A.warehouseCode = vwrhse)
       AND (dAsOf IS NULL OR DATE(A.dtAdded) <= dAsOf)
       AND A.fromModule IN ('TI','GR','IT','GRPO') AND D.onHand > 0
     GROUP BY A.itemcode, C.serialNo, A.warehouseCode
     ORDER BY A.itemcode, A.dtAdded;
END$$

-- rptIncomingPayment, and the incoming payment print layout: one incoming payment, its header
-- with the customer and one row per tender line.
DROP PROCEDURE IF EXISTS IncomingPayment$$
CREATE PROCEDURE IncomingPayment(IN DocKey VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           h.transNo, DATE_FORMAT(h.transdate,'%m/%d/%Y') AS transDate,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate, h.docType, h.status,
           h.customercode, IFNULL(c.customerName,'') AS customerName, IFNULL(c.address,'') AS address,
           IFNULL(c.tinNo,'') AS tinNo, IFNULL(h.referenceNo,'') AS referenceNo,
           IFNULL(h.invoiceTransNo,'') AS invoiceTransNo, IFNULL(h.remarks,'') AS remarks,
           h.amntdue, h.docdisc, h.amntrec, h.amntpaid, h.amntchange,
           l.paytype, l.tenderType, l.payamnt, IFNULL(l.bankname,'') AS bankName,
           IFNULL(l.chequeNo,'') AS chequeNo, DATE_FORMAT(l.dtCheck,'%m/%d/%Y') AS dtCheck,
           IFNULL(l.accountNo,'') AS accountNo, IFNULL(l.bankTransferReference,'') AS bankTransferReference
      FROM incomingpaymenth h
      LEFT JOIN incomingpaymentl l ON l.transno = h.transNo
      LEFT JOIN customer c ON h.customercode = c.code
     WHERE h.transNo = DocKey;
END$$

-- ---------------------------------------------------------------------------------------------
-- DailySummaryForm: the report type dropdown names the procedure; each takes the date range
-- (yyyy/MM/dd) and the branch ("All" for every branch) and reads the posted point-of-sale
-- invoices (invh/invl, payments inpay1/inpay2, tenders paytype).
-- ---------------------------------------------------------------------------------------------

-- TaxServiceReport: sales, VAT and discounts per day and branch.
DROP PROCEDURE IF EXISTS sumTax$$
CREATE PROCEDURE sumTax(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT DATE_FORMAT(i.transDate,'%Y/%m/%d') AS salesDate, i.brcode, IFNULL(b.brnme,'') AS branchName,
           COUNT(DISTINCT i.transNo) AS transactions,
           SUM(IFNULL(d.linettl,0)) AS grossSales,
           SUM(IFNULL(d.vatamt,0)) AS vatableSales,
           SUM(IFNULL(d.linettl,0) - IFNULL(d.vatamt,0)) AS vatAmount,
           SUM(IFNULL(d.discount,0)) AS discount
      FROM invh i
      JOIN invl d ON d.transNo = i.transNo
      LEFT JOIN branch b ON b.brCode = i.brcode
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     GROUP BY DATE(i.transDate), i.brcode
     ORDER BY DATE(i.transDate), i.brcode;
END$$

-- DailySalesReport: every item sold, with its invoice.
DROP PROCEDURE IF EXISTS sumSales$$
CREATE PROCEDURE sumSales(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT DATE_FORMAT(i.transDate,'%Y/%m/%d') AS salesDate, i.brcode, IFNULL(b.brnme,'') AS branchName,
           i.transNo, IFNULL(i.invno,'') AS invNo, IFNULL(i.orno,'') AS orNo,
           IFNULL(i.custname,'') AS customerName, IFNULL(s.sempnm,'') AS salesPerson,
           IFNULL(i.paytype,'') AS payType, d.itemcd, d.itemnm, IFNULL(d.serno,'') AS serNo,
           d.qty, d.price, d.discount, d.vatamt, d.linettl
      FROM invh i
      JOIN invl d ON d.transNo = i.transNo
      LEFT JOIN branch b ON b.brCode = i.brcode
      LEFT JOIN salesemp s ON s.sempcd = i.saleper
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     ORDER BY i.transDate, i.transNo;
END$$

-- TendersTotalReport: payments per tender (payment type) and branch.
DROP PROCEDURE IF EXISTS sumTenderTotals$$
CREATE PROCEDURE sumTenderTotals(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT i.brcode, IFNULL(b.brnme,'') AS branchName, p.paytype AS payType,
           IFNULL(pt.paynm, p.paytype) AS tenderName, IFNULL(pt.Type,'') AS tenderType,
           COUNT(DISTINCT i.transNo) AS transactions, SUM(IFNULL(p.payamnt,0)) AS amount
      FROM invh i
      JOIN inpay1 p ON p.transno = i.transNo
      LEFT JOIN paytype pt ON pt.paycd = p.paytype
      LEFT JOIN branch b ON b.brCode = i.brcode
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     GROUP BY i.brcode, p.paytype
     ORDER BY i.brcode, pt.Type, tenderName;
END$$

-- HourlyPMIXTemp: product mix (quantity and sales per item) per hour of the day.
DROP PROCEDURE IF EXISTS HourlyPMIXTemp$$
CREATE PROCEDURE HourlyPMIXTemp(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT HOUR(i.transDate) AS salesHour,
           CONCAT(LPAD(HOUR(i.transDate),2,'0'),':00-',LPAD(HOUR(i.transDate),2,'0'),':59') AS hourRange,
           d.itemcd, d.itemnm, SUM(IFNULL(d.qty,0)) AS qty, SUM(IFNULL(d.linettl,0)) AS sales
      FROM invh i
      JOIN invl d ON d.transNo = i.transNo
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     GROUP BY HOUR(i.transDate), d.itemcd
     ORDER BY salesHour, d.itemnm;
END$$

-- DaypartPMIXTemp: product mix per part of the day (before 11:00 Morning, to 14:00 Lunch,
-- to 17:00 Afternoon, to 21:00 Dinner, later Late Night).
DROP PROCEDURE IF EXISTS DaypartPMIXTemp$$
CREATE PROCEDURE DaypartPMIXTemp(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT CASE WHEN HOUR(i.transDate) < 11 THEN 1 WHEN HOUR(i.transDate) < 14 THEN 2
                WHEN HOUR(i.transDate) < 17 THEN 3 WHEN HOUR(i.transDate) < 21 THEN 4 ELSE 5 END AS daypartNo,
           CASE WHEN HOUR(i.transDate) < 11 THEN 'Morning' WHEN HOUR(i.transDate) < 14 THEN 'Lunch'
                WHEN HOUR(i.transDate) < 17 THEN 'Afternoon' WHEN HOUR(i.transDate) < 21 THEN 'Dinner'
                ELSE 'Late Night' END AS daypart,
           d.itemcd, d.itemnm, SUM(IFNULL(d.qty,0)) AS qty, SUM(IFNULL(d.linettl,0)) AS sales
      FROM invh i
      JOIN invl d ON d.transNo = i.transNo
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     GROUP BY daypartNo, d.itemcd
     ORDER BY daypartNo, d.itemnm;
END$$

-- FinancialReport: per day and branch the number of sales, gross sales, discounts, net sales,
-- VAT, the amount collected and the average sale.
DROP PROCEDURE IF EXISTS FinancialTemp$$
CREATE PROCEDURE FinancialTemp(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT DATE_FORMAT(i.transDate,'%Y/%m/%d') AS salesDate, i.brcode, IFNULL(b.brnme,'') AS branchName,
           COUNT(*) AS transactions,
           SUM(IFNULL(t.linettl,0) + IFNULL(t.discount,0)) AS grossSales,
           SUM(IFNULL(t.discount,0)) AS discount,
           SUM(IFNULL(t.linettl,0)) AS netSales,
           SUM(IFNULL(t.linettl,0) - IFNULL(t.vatamt,0)) AS vatAmount,
           SUM(IFNULL(t.vatamt,0)) AS netOfVat,
           SUM(IFNULL(p.amntpaid,0)) AS amountCollected,
           ROUND(SUM(IFNULL(t.linettl,0)) / COUNT(*), 2) AS averageSale
      FROM invh i
      LEFT JOIN (SELECT transNo, SUM(linettl) AS linettl, SUM(discount) AS discount, SUM(vatamt) AS vatamt
                   FROM invl GROUP BY transNo) t ON t.transNo = i.transNo
      LEFT JOIN (SELECT transNo, SUM(amntpaid) AS amntpaid FROM inpay2 GROUP BY transNo) p ON p.transNo = i.transNo
      LEFT JOIN branch b ON b.brCode = i.brcode
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     GROUP BY DATE(i.transDate), i.brcode
     ORDER BY DATE(i.transDate), i.brcode;
END$$

-- FinancialReport's subreport FinancialTempSUB: the payments per day and tender.
DROP PROCEDURE IF EXISTS FinancialTempSUB$$
CREATE PROCEDURE FinancialTempSUB(IN startDate VARCHAR(30), IN endDate VARCHAR(30), IN branchCode VARCHAR(20))
BEGIN
    SELECT DATE_FORMAT(i.transDate,'%Y/%m/%d') AS salesDate, p.paytype AS payType,
           IFNULL(pt.paynm, p.paytype) AS tenderName, COUNT(DISTINCT i.transNo) AS transactions,
           SUM(IFNULL(p.payamnt,0)) AS amount
      FROM invh i
      JOIN inpay1 p ON p.transno = i.transNo
      LEFT JOIN paytype pt ON pt.paycd = p.paytype
     WHERE i.status = 'Posted'
       AND i.transDate >= DATE(startDate) AND i.transDate < DATE(endDate) + INTERVAL 1 DAY
       AND (IFNULL(branchCode,'') IN ('','All') OR i.brcode = branchCode)
     GROUP BY DATE(i.transDate), p.paytype
     ORDER BY DATE(i.transDate), tenderName;
END$$

-- ---------------------------------------------------------------------------------------------
-- Search popups and lists (VBDBHelper.GetDataSet with CommandType.StoredProcedure)
-- ---------------------------------------------------------------------------------------------

-- EquipmentCardForm customer search: grid cells 0 code, 1 name.
DROP PROCEDURE IF EXISTS searchCustomer$$
CREATE PROCEDURE searchCustomer(IN searchString VARCHAR(100))
BEGIN
    SELECT code, customerName
      FROM customer
     WHERE isActive = 1
       AND (code LIKE CONCAT('%', IFNULL(searchString,''), '%')
            OR customerName LIKE CONCAT('%', IFNULL(searchString,''), '%'))
     ORDER BY customerName;
END$$

-- PurchaseOrderForm vendor search: grid cells 0 code, 1 name, 2 payment terms, 3 currency.
-- sqlWhere is the page's own condition (" and (currencyCode = 'PHP' or currencyCode is null) "
-- or empty), appended to the query.
DROP PROCEDURE IF EXISTS searchVendor$$
CREATE PROCEDURE searchVendor(IN searchString VARCHAR(100), IN sqlWhere VARCHAR(1000))
BEGIN
    SET @searchVendorText = CONCAT('%', IFNULL(searchString,''), '%');
    SET @searchVendorSQL = CONCAT(
        'SELECT code, vendorname, IFNULL(paymentTerms,'''') AS paymentTerms, ',
        'IFNULL(currencyCode,''PHP'') AS currencyCode ',
        'FROM vendor WHERE isActive = 1 AND (code LIKE ? OR vendorname LIKE ?) ',
        IFNULL(sqlWhere,''), ' ORDER BY vendorname');
    PREPARE searchVendorStmt FROM @searchVendorSQL;
    EXECUTE searchVendorStmt USING @searchVendorText, @searchVendorText;
    DEALLOCATE PREPARE searchVendorStmt;
END$$

-- ServiceCallForm: the users for "handled by" and "assigned to" (usernm, userid).
DROP PROCEDURE IF EXISTS SP_S_Users$$
CREATE PROCEDURE SP_S_Users()
BEGIN
    SELECT userid, usernm, usercd
      FROM users
     WHERE IFNULL(inactive,0) = 0
     ORDER BY usernm;
END$$

-- ServiceCallForm customer search over the equipment cards: grid cells 0 customerCode,
-- 1 custmrName. searchString is the page's own condition
-- ("AND (customerCode like '%x%' OR custmrName like '%x%')" or empty).
DROP PROCEDURE IF EXISTS searchCustomerEquipment$$
CREATE PROCEDURE searchCustomerEquipment(IN searchString VARCHAR(1000))
BEGIN
    SET @searchEquipmentSQL = CONCAT(
        'SELECT customerCode, custmrName FROM equipmentcard WHERE isActive = 1 ',
        IFNULL(searchString,''), ' GROUP BY customerCode, custmrName ORDER BY custmrName');
    PREPARE searchEquipmentStmt FROM @searchEquipmentSQL;
    EXECUTE searchEquipmentStmt;
    DEALLOCATE PREPARE searchEquipmentStmt;
END$$

-- ---------------------------------------------------------------------------------------------
-- Document print layouts (RPTLOUT.spName). PrintReportForm binds every parameter of the
-- layout's procedure to the document number of the print link (t=), SalesOrderItem_Report_V2
-- to the user code and the document number. Each returns the document header joined with its
-- lines, one row per line; a draft is found by its draft number as well.
-- ---------------------------------------------------------------------------------------------

-- Sales quotation (module 33).
DROP PROCEDURE IF EXISTS rpt_SalesQuotation$$
CREATE PROCEDURE rpt_SalesQuotation(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status, h.doctype,
           DATE_FORMAT(h.transDate,'%m/%d/%Y') AS transDate, DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate,
           DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS validUntil,
           h.customercode AS customerCode, IFNULL(c.customerName,'') AS customerName, IFNULL(c.address,'') AS address,
           IFNULL(c.tinNo,'') AS tinNo, IFNULL(h.customerRefNo,'') AS customerRefNo, IFNULL(h.paymentTerms,'') AS paymentTerms,
           h.currencyCode, IFNULL(h.remarks,'') AS remarks,
           l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxCode, l.taxAmount, l.lineTotalLocal,
           h.totalBeforeDiscount, h.discount AS documentDiscount, h.freight, h.tax, h.totalPaymentDue
      FROM salesquotationh h
      LEFT JOIN salesquotationl l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN customer c ON h.customercode = c.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- Sales order (module 34); vuserCode is the user who prints.
DROP PROCEDURE IF EXISTS SalesOrderItem_Report_V2$$
CREATE PROCEDURE SalesOrderItem_Report_V2(IN vuserCode VARCHAR(50), IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(a.transNo,''), a.draftNo) AS transNo, a.status, a.doctype, IFNULL(a.freight,0) AS Freight, 0 AS Wtax,
           a.currencyCode, c.code AS CustomerCode, c.customerName, c.address, c.tinNo AS Tinno,
           DATE_FORMAT(a.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(a.deliveryDate,'%m/%d/%Y') AS deliveryDate,
           IFNULL(a.customerRefNo,'') AS customerRefNo, IFNULL(a.customercontactPerson,'') AS customercontactPerson,
           IFNULL(a.paymentTerms,'') AS paymentTerms, IFNULL(a.remarks,'') AS remarks,
           b.solID, b.itemcd, b.itemnm, b.qty, b.UoMCode, b.unitprice AS UnitPrice,
           (b.unitprice * b.qty) AS AmountBefDisc, b.discount, b.taxAmount, b.lineTotalLocal,
           a.totalPaymentDue, (SELECT usernm FROM users WHERE usercd = vuserCode LIMIT 1) AS printedBy
      FROM salesorderh a
      LEFT JOIN salesorderl b ON b.transno IN (a.transNo, a.draftNo)
      LEFT JOIN customer c ON a.customercode = c.code
     WHERE (a.transNo = pTransNo OR a.draftNo = pTransNo) AND IFNULL(b.qty,1) > 0
     ORDER BY b.solID;
END$$

-- Delivery (module 35).
DROP PROCEDURE IF EXISTS rpt_Delivery$$
CREATE PROCEDURE rpt_Delivery(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(A.transNo,''), A.draftNo) AS transNo, IFNULL(A.drNo,'') AS drNo, A.status, A.docType,
           DATE_FORMAT(A.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(A.deliveryDate,'%m/%d/%Y') AS deliveryDate,
           A.customercode AS customerCode, IFNULL(C.customerName,'') AS customerName,
           IFNULL(A.shipToAddress, C.address) AS address, IFNULL(C.mobileNo,'') AS mobileNo,
           IFNULL(A.customerRefNo,'') AS customerRefNo, IFNULL(A.remarks,'') AS remarks,
           B.basedTransNo, B.itemcd, B.itemnm, B.qty, B.UoMCode, B.unitprice, B.discount, B.taxAmount,
           B.lineTotalLocal, B.wrhse, A.totalPaymentDue
      FROM deliveryh A
      LEFT JOIN deliveryl B ON B.transno IN (A.transNo, A.draftNo)
      LEFT JOIN customer C ON A.customercode = C.code
     WHERE A.transNo = pTransNo OR A.draftNo = pTransNo;
END$$

-- Sales return (module 36).
DROP PROCEDURE IF EXISTS rpt_SalesReturn$$
CREATE PROCEDURE rpt_SalesReturn(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(A.transNo,''), A.draftNo) AS ReturnNo, A.status, A.doctype,
           DATE_FORMAT(A.documentDate,'%m/%d/%Y') AS ReturnDate,
           A.customercode AS BPCode, IFNULL(D.customerName,'') AS customerName, IFNULL(D.address,'') AS address,
           IFNULL(A.customerRefNo,'') AS customerRefNo, IFNULL(A.remarks,'') AS remarks,
           B.basedTransNo, B.itemcd AS itemcode, B.itemnm AS ItemDescription, B.qty AS Qty, B.UoMCode,
           B.unitPrice, B.lineTotalLocal, IFNULL(G.name, B.returnReason) AS Reason, A.totalPaymentDue
      FROM returnh A
      LEFT JOIN returnl B ON B.transno IN (A.transNo, A.draftNo)
      LEFT JOIN customer D ON A.customercode = D.code
      LEFT JOIN retclosing G ON B.returnReason = G.code
     WHERE A.transNo = pTransNo OR A.draftNo = pTransNo;
END$$

-- A/R invoice, A/R reserve invoice (module 58) and lay-away invoice, all in invoiceh.
DROP PROCEDURE IF EXISTS rpt_ARInvoice$$
CREATE PROCEDURE rpt_ARInvoice(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.invType, h.status, h.docType,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS dueDate,
           h.customercode AS customerCode, IFNULL(c.customerName,'') AS customerName,
           IFNULL(h.billToAddress, c.address) AS address, IFNULL(c.tinNo,'') AS tinNo,
           IFNULL(h.customerRefNo,'') AS customerRefNo, IFNULL(h.paymentTerms,'') AS paymentTerms,
           IFNULL(h.U_SINo,'') AS SINo, h.currencyCode, IFNULL(h.remarks,'') AS remarks,
           l.basedTransNo, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxCode,
           l.taxAmount, l.lineTotalLocal,
           h.totalBeforeDiscount, h.discount AS documentDiscount, h.freight, h.tax, h.downpayment,
           h.wtaxamount, h.totalPaymentDue, h.amountPaid, h.amountBalance
      FROM invoiceh h
      LEFT JOIN invoicel l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN customer c ON h.customercode = c.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- A/R down payment invoice.
DROP PROCEDURE IF EXISTS rpt_ARDownPaymentInvoice$$
CREATE PROCEDURE rpt_ARDownPaymentInvoice(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status, h.docType, h.dpm AS downPaymentPercent,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS dueDate,
           h.customercode AS customerCode, IFNULL(c.customerName,'') AS customerName,
           IFNULL(h.billToAddress, c.address) AS address, IFNULL(c.tinNo,'') AS tinNo,
           IFNULL(h.customerRefNo,'') AS customerRefNo, IFNULL(h.paymentTerms,'') AS paymentTerms,
           h.currencyCode, IFNULL(h.remarks,'') AS remarks,
           l.basedTransNo, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxCode,
           l.taxAmount, l.lineTotalLocal,
           h.totalBeforeDiscount, h.tax, h.totalPaymentDue, h.amountPaid, h.amountBalance
      FROM ardownpaymentinvoiceh h
      LEFT JOIN ardownpaymentinvoicel l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN customer c ON h.customercode = c.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- A/R credit memo (module 60).
DROP PROCEDURE IF EXISTS rpt_ARCreditMemo$$
CREATE PROCEDURE rpt_ARCreditMemo(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status, h.docType,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate,
           h.customercode AS customerCode, IFNULL(c.customerName,'') AS customerName, IFNULL(c.address,'') AS address,
           IFNULL(c.tinNo,'') AS tinNo, IFNULL(h.customerRefNo,'') AS customerRefNo, h.currencyCode,
           IFNULL(h.remarks,'') AS remarks,
           l.basedTransNo, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxCode,
           l.taxAmount, l.lineTotalLocal,
           h.totalBeforeDiscount, h.tax, h.wtaxamount, h.totalPaymentDue
      FROM arcreditmemoh h
      LEFT JOIN arcreditmemol l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN customer c ON h.customercode = c.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- Pick list (module 63); the link passes the pick list id.
DROP PROCEDURE IF EXISTS rpt_PickList$$
CREATE PROCEDURE rpt_PickList(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           h.id AS pickListNo, DATE_FORMAT(h.pickDate,'%m/%d/%Y') AS pickDate, h.stat AS status,
           IFNULL(u.usernm, h.usercode) AS preparedBy, IFNULL(p.usernm, h.picker) AS picker,
           IFNULL(h.remarks,'') AS remarks,
           l.transType, l.transNo AS baseDocument, l.bpcode AS customerCode, IFNULL(c.customerName,'') AS customerName,
           l.itemcode, IFNULL(i.itmnme,'') AS itemName, l.uomcode, l.wrhse, l.releasedQty, l.pickedQty
      FROM picklisth h
      LEFT JOIN picklistl l ON l.parentID = h.id
      LEFT JOIN customer c ON c.code = l.bpcode
      LEFT JOIN item i ON i.itmcode = l.itemcode
      LEFT JOIN users u ON u.usercd = h.usercode
      LEFT JOIN users p ON p.usercd = h.picker
     WHERE h.id = pTransNo;
END$$

-- Dispatch: the deliveries handed to a driver.
DROP PROCEDURE IF EXISTS rpt_Dispatch$$
CREATE PROCEDURE rpt_Dispatch(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status,
           DATE_FORMAT(h.transDate,'%m/%d/%Y') AS transDate, DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS deliveryDate,
           IFNULL(h.driver,'') AS driver, IFNULL(h.plate,'') AS plate, IFNULL(h.remarks,'') AS remarks,
           l.deltransno AS deliveryNo, l.customercode AS customerCode, l.customername AS customerName,
           l.address, l.customerrefNo AS customerRefNo, l.amountCollected
      FROM dispatchh h
      LEFT JOIN dispatchl l ON l.transno IN (h.transNo, h.draftNo)
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- Purchase order (module 23).
DROP PROCEDURE IF EXISTS rpt_PurchaseOrder$$
CREATE PROCEDURE rpt_PurchaseOrder(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(A.transNo,''), A.draftNo) AS transno, A.status, A.doctype,
           DATE_FORMAT(A.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(A.deliveryDate,'%m/%d/%Y') AS deliveryDate,
           C.code AS SupplierCode, C.vendorname AS SupplierName, IFNULL(C.address,'') AS SupplierAddress,
           IFNULL(A.vendorRefNo,'') AS vendorRefNo, IFNULL(A.paymentTerms,'') AS paymentTerms,
           IFNULL(A.PurchaseRequisition,'') AS PurchaseRequisition, A.currencyCode, IFNULL(A.remarks,'') AS remarks,
           B.itemcd, B.itemnm AS ItemDescription, B.qty AS RequiredQuantity, B.unitprice AS ProjectedPrice,
           B.UoMCode AS UnitofMeasure, B.discount, B.taxCode, B.taxAmount, B.lineCurrency, B.lineTotalLocal AS LineTotal,
           A.totalBeforeDiscount, A.freight, A.tax, A.totalPaymentDue
      FROM purchaseorderh A
      LEFT JOIN purchaseorderl B ON B.transno IN (A.transNo, A.draftNo)
      LEFT JOIN vendor C ON A.vendorcode = C.code
     WHERE A.transNo = pTransNo OR A.draftNo = pTransNo;
END$$

-- Goods receipt PO (module 24).
DROP PROCEDURE IF EXISTS rpt_GRPO$$
CREATE PROCEDURE rpt_GRPO(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(A.transNo,''), A.draftNo) AS transno, A.status, A.doctype,
           DATE_FORMAT(A.documentDate,'%m/%d/%Y') AS documentDate,
           C.code AS SupplierCode, C.vendorname AS SupplierName, IFNULL(A.vendorRefNo,'') AS vendorRefNo,
           IFNULL(A.receivingSlip,'') AS receivingSlip, IFNULL(A.PurchaseOrderReference,'') AS PurchaseOrderReference,
           A.currencyCode, IFNULL(A.remarks,'') AS remarks,
           B.basedTransNo, B.itemcd, B.itemnm AS ItemDescription, B.qty AS ReceivedQuantity, B.unitPrice AS Price,
           B.UoMCode AS UnitofMeasure, B.discount, B.taxCode, B.taxAmount, B.lineCurrency, B.lineTotalLocal AS LineTotal,
           B.wrhse, A.totalBeforeDiscount, A.tax, A.totalPaymentDue
      FROM grpoh A
      LEFT JOIN grpol B ON B.transno IN (A.transNo, A.draftNo)
      LEFT JOIN vendor C ON A.vendorcode = C.code
     WHERE A.transNo = pTransNo OR A.draftNo = pTransNo;
END$$

-- Goods return (module 25).
DROP PROCEDURE IF EXISTS rpt_GoodsReturn$$
CREATE PROCEDURE rpt_GoodsReturn(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status, h.doctype,
           DATE_FORMAT(h.transDate,'%m/%d/%Y') AS DocDate, DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS DocDueDate,
           h.vendorcode AS vendorCode, IFNULL(v.vendorname,'') AS CardName, IFNULL(v.address,'') AS Address,
           IFNULL(h.GRPOReference,'') AS GRPOReference, IFNULL(h.PurchaseOrderReference,'') AS PurchaseOrderReference,
           IFNULL(h.paymentTerms,'') AS PymntGroup, IFNULL(h.remarks,'') AS Comments,
           l.itemcd, IFNULL(l.itemnm,'') AS Dscription, l.UoMCode AS unitMsr, IFNULL(l.qty,0) AS Quantity,
           IFNULL(l.unitPrice,0) AS Price, IFNULL(l.unitPrice * l.qty,0) AS LineTotal, l.wrhse,
           IFNULL(h.totalPaymentDue,0) AS DocTotal
      FROM goodsreturnh h
      LEFT JOIN goodsreturnl l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN vendor v ON h.vendorcode = v.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- A/P invoice (module 40) and A/P reserve invoice (module 53), both in apinvoiceh.
DROP PROCEDURE IF EXISTS rpt_APInvoice$$
CREATE PROCEDURE rpt_APInvoice(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.invType, h.status, h.docType,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS dueDate,
           h.vendorcode AS vendorCode, IFNULL(v.vendorname,'') AS vendorName, IFNULL(v.address,'') AS address,
           IFNULL(v.tinNo,'') AS tinNo, IFNULL(h.VendorRefNo,'') AS vendorRefNo, IFNULL(h.paymentTerms,'') AS paymentTerms,
           h.currencyCode, IFNULL(h.remarks,'') AS remarks,
           l.basedTransNo, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxCode, l.taxAmount,
           l.lineTotalLocal,
           h.totalBeforeDiscount, h.discount AS documentDiscount, h.freight, h.tax, h.downpayment, h.wtaxamount,
           h.totalPaymentDue, h.amountpaid, h.amountBalance
      FROM apinvoiceh h
      LEFT JOIN apinvoicel l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN vendor v ON h.vendorcode = v.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- A/P down payment invoice (module 52).
DROP PROCEDURE IF EXISTS rpt_APDownPaymentInvoice$$
CREATE PROCEDURE rpt_APDownPaymentInvoice(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status, h.docType, h.dpm AS downPaymentPercent,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate, DATE_FORMAT(h.deliveryDate,'%m/%d/%Y') AS dueDate,
           h.vendorcode AS vendorCode, IFNULL(v.vendorname,'') AS vendorName, IFNULL(v.address,'') AS address,
           IFNULL(h.vendorRefNo,'') AS vendorRefNo, IFNULL(h.paymentTerms,'') AS paymentTerms, h.currencyCode,
           IFNULL(h.remarks,'') AS remarks,
           l.basedtransno AS basedTransNo, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitprice, l.discount, l.taxCode,
           l.taxAmount, l.lineTotalLocal,
           h.totalBeforeDiscount, h.tax, h.totalPaymentDue, h.amountPaid, h.amountBalance
      FROM apdownpaymentinvoiceh h
      LEFT JOIN apdownpaymentinvoicel l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN vendor v ON h.vendorcode = v.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- A/P credit memo (module 54).
DROP PROCEDURE IF EXISTS rpt_APCreditMemo$$
CREATE PROCEDURE rpt_APCreditMemo(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(h.transNo,''), h.draftNo) AS transNo, h.status, h.docType,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate,
           h.vendorcode AS vendorCode, IFNULL(v.vendorname,'') AS vendorName, IFNULL(v.address,'') AS address,
           IFNULL(h.vendorRefNo,'') AS vendorRefNo, h.currencyCode, IFNULL(h.remarks,'') AS remarks,
           l.basedTransNo, l.itemcd, l.itemnm, l.qty, l.UoMCode, l.unitPrice, l.discount, l.taxCode, l.taxAmount,
           l.lineTotalLocal,
           h.totalBeforeDiscount, h.tax, h.wtaxamount, h.totalPaymentDue
      FROM apcreditmemoh h
      LEFT JOIN apcreditmemol l ON l.transno IN (h.transNo, h.draftNo)
      LEFT JOIN vendor v ON h.vendorcode = v.code
     WHERE h.transNo = pTransNo OR h.draftNo = pTransNo;
END$$

-- Outgoing payment: header with the vendor, one row per payment line.
DROP PROCEDURE IF EXISTS rpt_OutgoingPayment$$
CREATE PROCEDURE rpt_OutgoingPayment(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           h.transNo, h.status, DATE_FORMAT(h.transdate,'%m/%d/%Y') AS transDate,
           DATE_FORMAT(h.documentDate,'%m/%d/%Y') AS documentDate,
           h.vendorcode AS vendorCode, IFNULL(v.vendorname,'') AS vendorName, IFNULL(v.address,'') AS address,
           IFNULL(h.referenceNo,'') AS referenceNo, IFNULL(h.apinvoicetransno,'') AS apInvoiceTransNo,
           IFNULL(h.remarks,'') AS remarks, h.amntdue, h.docdisc, h.amntpaid,
           l.paytype, l.tenderType, l.payamnt, IFNULL(l.bankName,'') AS bankName, IFNULL(l.bankBranch,'') AS bankBranch,
           IFNULL(l.chequeNo,'') AS chequeNo, DATE_FORMAT(l.dtCheck,'%m/%d/%Y') AS dtCheck,
           IFNULL(l.accountNo,'') AS accountNo, IFNULL(l.bankTransferReference,'') AS bankTransferReference
      FROM outgoingpaymenth h
      LEFT JOIN outgoingpaymentl l ON l.transno = h.transNo
      LEFT JOIN vendor v ON h.vendorcode = v.code
     WHERE h.transNo = pTransNo;
END$$

-- Goods issue (module 31).
DROP PROCEDURE IF EXISTS rpt_GoodsIssue$$
CREATE PROCEDURE rpt_GoodsIssue(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(A.transno,''), A.draftNo) AS transno, A.status, DATE_FORMAT(A.transDate,'%m/%d/%Y') AS transDate,
           A.issuetype, IFNULL(A.docReference,'') AS Reference, IFNULL(A.remarks,'') AS remarks,
           B.wrhse AS WarehouseCode, C.warehouseName AS WhaseName, B.itemcd, B.itemnm, B.qty, B.uomCode AS UoMCode,
           B.unitprice, B.glaccount, B.lnstatus, B.usercd
      FROM gissueh A
      LEFT JOIN gissuel B ON B.transno IN (A.transno, A.draftNo)
      LEFT JOIN warehouse C ON B.wrhse = C.warehouseCode
     WHERE A.transno = pTransNo OR A.draftNo = pTransNo;
END$$

-- Goods receipt (module 32).
DROP PROCEDURE IF EXISTS rpt_GoodsReceipt$$
CREATE PROCEDURE rpt_GoodsReceipt(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           COALESCE(NULLIF(A.transno,''), A.draftNo) AS transno, A.status, DATE_FORMAT(A.transDate,'%m/%d/%Y') AS transDate,
           A.issuetype AS receiptType, IFNULL(A.docReference,'') AS Reference, IFNULL(A.remarks,'') AS remarks,
           B.wrhse AS WarehouseCode, C.warehouseName AS WhaseName, B.itemcd, B.itemnm, B.qty, B.uomCode AS UoMCode,
           B.unitprice, B.glAccount, B.lnstatus, B.usercd
      FROM greceipth A
      LEFT JOIN greceiptl B ON B.transno IN (A.transno, A.draftNo)
      LEFT JOIN warehouse C ON B.wrhse = C.warehouseCode
     WHERE A.transno = pTransNo OR A.draftNo = pTransNo;
END$$

-- Inventory transfer (module 66).
DROP PROCEDURE IF EXISTS rpt_InventoryTransfer$$
CREATE PROCEDURE rpt_InventoryTransfer(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           A.transNo, A.status, DATE_FORMAT(A.transDate,'%m/%d/%Y') AS transDate,
           IFNULL(A.prfNo,'') AS Reference, IFNULL(A.remarks,'') AS remarks,
           B.fromwarehouse AS fromWarehouse, F.warehouseName AS fromWhseName,
           B.wrhse AS toWarehouse, T.warehouseName AS toWhseName,
           B.itemcd, B.itemnm, B.qty, B.uomCode AS UoMCode, B.lnstatus, B.usercd
      FROM inventorytransferh A
      LEFT JOIN inventorytransferl B ON B.transno = A.transNo
      LEFT JOIN warehouse F ON F.warehouseCode = B.fromwarehouse
      LEFT JOIN warehouse T ON T.warehouseCode = B.wrhse
     WHERE A.transNo = pTransNo;
END$$

-- Branch transfer-out.
DROP PROCEDURE IF EXISTS rpt_TransferOut$$
CREATE PROCEDURE rpt_TransferOut(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           A.transno, A.status, DATE_FORMAT(A.transDate,'%m/%d/%Y') AS transDate,
           A.tobrncd AS toBranch, A.tobrnnm AS toBranchName, IFNULL(A.prfNo,'') AS prfNo, A.nobox,
           IFNULL(A.Remarks,'') AS Remarks,
           B.fromWarehouse, F.warehouseName AS fromWhseName, B.wrhse AS toWarehouse, T.warehouseName AS toWhseName,
           B.itemcd, B.itemnm, B.qty, B.UoMCode, B.lnstatus, B.usercd
      FROM trout A
      LEFT JOIN troutln B ON B.transno = A.transno
      LEFT JOIN warehouse F ON F.warehouseCode = B.fromWarehouse
      LEFT JOIN warehouse T ON T.warehouseCode = B.wrhse
     WHERE A.transno = pTransNo;
END$$

-- Branch transfer-in (module 28).
DROP PROCEDURE IF EXISTS rpt_TransferIn$$
CREATE PROCEDURE rpt_TransferIn(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           A.transno, A.status, DATE_FORMAT(A.transDate,'%m/%d/%Y') AS transDate,
           IFNULL(A.prfNo,'') AS Reference, IFNULL(A.remarks,'') AS remarks,
           B.fromwarehouse AS fromWarehouse, D.warehouseName AS fromWhsename,
           B.wrhse AS toWarehouse, C.warehouseName AS toWhaseName,
           B.itemcd, B.itemnm, B.qty, B.UoMCode, B.lnstatus, B.usercd
      FROM trinh A
      LEFT JOIN trinl B ON B.transno = A.transno
      LEFT JOIN warehouse C ON B.wrhse = C.warehouseCode
      LEFT JOIN warehouse D ON B.fromwarehouse = D.warehouseCode
     WHERE A.transno = pTransNo;
END$$

-- Parent production order (module 74); the link passes the docEntry.
DROP PROCEDURE IF EXISTS rpt_ParentProductionOrder$$
CREATE PROCEDURE rpt_ParentProductionOrder(IN pTransNo VARCHAR(50))
BEGIN
    SELECT (SELECT name FROM company LIMIT 1) AS companyName,
           h.docEntry, h.DocNum, h.ProdNo, h.Plant, h.Shift, h.prodtype, h.Status,
           DATE_FORMAT(h.ProdDate,'%m/%d/%Y') AS ProdDate, DATE_FORMAT(h.ProdDueDate,'%m/%d/%Y') AS ProdDueDate,
           l.LineId, l.ChildPO, l.ChildPOProd, l.ItemCode, l.ItemDescription, l.UomCode, l.Qty, l.OpenQty,
           l.GoodQty, l.DentedQty, l.SampleQty, DATE_FORMAT(l.ReceiptDate,'%m/%d/%Y') AS ReceiptDate
      FROM productionparent h
      LEFT JOIN productionparent1 l ON l.docEntry = h.docEntry
     WHERE h.docEntry = pTransNo
     ORDER BY l.LineId;
END$$

DELIMITER ;
