-- BeldeTix databases: QCommon (the company list of the login page) and one company database, beldetix.
-- Every table and column the code names, in plain form: nullable columns, an AUTO_INCREMENT id where the
-- code leaves the id out of its INSERT and reads it back, a primary key on the code of a master row.
-- The server runs with lower_case_table_names=1 and sql_mode='' (scripts/mariadb.cnf).
-- Load with the mariadb client: mariadb < db/schema.sql

CREATE DATABASE IF NOT EXISTS QCommon;
USE QCommon;

CREATE TABLE IF NOT EXISTS `company` (
  `companyName` VARCHAR(255) NULL,
  `databaseName` VARCHAR(255) NULL,
  `isActive` INT NULL
);

CREATE DATABASE IF NOT EXISTS beldetix;
USE beldetix;

CREATE TABLE IF NOT EXISTS `item` (
  `itmcode` VARCHAR(255) NOT NULL,
  `addedByUser` VARCHAR(255) NULL,
  `barcode` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `diamondKarat` DECIMAL(19,6) NULL,
  `dtadded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastmodified` DATETIME NULL,
  `firmcode` VARCHAR(255) NULL,
  `firmname` VARCHAR(255) NULL,
  `foreignName` VARCHAR(255) NULL,
  `forPick` INT NULL,
  `goldType` VARCHAR(255) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `invntitem` INT NULL,
  `invntlItem` INT NULL,
  `isActive` INT NULL,
  `isComitted` DECIMAL(19,6) NULL DEFAULT 0,
  `isSalesBom` INT NULL,
  `issuePrimarilyBy` VARCHAR(255) NULL,
  `isVatable` INT NULL,
  `itemnm` VARCHAR(255) NULL,
  `itemType` VARCHAR(255) NULL,
  `itmnme` VARCHAR(255) NULL,
  `itmsgrpcod` VARCHAR(255) NULL,
  `itmsgrpnam` VARCHAR(255) NULL,
  `karatofgold` VARCHAR(255) NULL,
  `lastmodifiedbyuser` VARCHAR(255) NULL,
  `lastPurchasedPrice` DECIMAL(19,6) NULL,
  `manageItemBy` VARCHAR(255) NULL,
  `managementMethod` VARCHAR(255) NULL,
  `numinbuy` DECIMAL(19,6) NULL,
  `numinsales` DECIMAL(19,6) NULL,
  `onHand` DECIMAL(19,6) NULL DEFAULT 0,
  `onhold` DECIMAL(19,6) NULL,
  `onOrder` DECIMAL(19,6) NULL DEFAULT 0,
  `planningMethod` VARCHAR(255) NULL,
  `PrefVendor` VARCHAR(255) NULL,
  `priceList` INT NULL,
  `procurementMethod` VARCHAR(255) NULL,
  `promoDiscount` DECIMAL(19,6) NULL,
  `purchaseItem` INT NULL,
  `purchasingUoM` VARCHAR(255) NULL,
  `pwdDiscount` DECIMAL(19,6) NULL,
  `salesItem` INT NULL,
  `salesUOM` VARCHAR(255) NULL,
  `senCitizenDiscount` DECIMAL(19,6) NULL,
  `SRP` VARCHAR(255) NULL,
  `stockCode` VARCHAR(255) NULL,
  `U_APN1` VARCHAR(255) NULL,
  `U_APN2` VARCHAR(255) NULL,
  `u_brand` VARCHAR(255) NULL,
  `U_MainGroup` VARCHAR(255) NULL,
  `UgpEntry` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoM` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `weight` DECIMAL(19,6) NULL,
  PRIMARY KEY (`itmcode`)
);

CREATE TABLE IF NOT EXISTS `customer` (
  `code` VARCHAR(255) NOT NULL,
  `addedByUser` VARCHAR(255) NULL,
  `address` VARCHAR(255) NULL,
  `AreaCode` VARCHAR(255) NULL,
  `bankCode` VARCHAR(255) NULL,
  `bankName` VARCHAR(255) NULL,
  `barangay` VARCHAR(255) NULL,
  `BPGroup1` VARCHAR(255) NULL,
  `BPGroup2` VARCHAR(255) NULL,
  `BPGroup3` VARCHAR(255) NULL,
  `BPGroup4` VARCHAR(255) NULL,
  `BPGroup5` VARCHAR(255) NULL,
  `BPGroup6` VARCHAR(255) NULL,
  `BPGroup7` VARCHAR(255) NULL,
  `BPGroup8` VARCHAR(255) NULL,
  `branch` VARCHAR(255) NULL,
  `CityCode` VARCHAR(255) NULL,
  `commitmentLimit` DECIMAL(19,6) NULL,
  `creditLimit` DECIMAL(19,6) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customerName` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `ECVatGroup` VARCHAR(255) NULL,
  `email` VARCHAR(255) NULL,
  `fathercard` VARCHAR(255) NULL,
  `firstname` VARCHAR(255) NULL,
  `GLAcnt` VARCHAR(255) NULL,
  `groupCode` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `isMotherBP` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `lastname` VARCHAR(255) NULL,
  `listnum` INT NULL,
  `middlename` VARCHAR(255) NULL,
  `mobileNo` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `phone1` VARCHAR(255) NULL,
  `phone2` VARCHAR(255) NULL,
  `ProvinceCode` VARCHAR(255) NULL,
  `RegionCode` VARCHAR(255) NULL,
  `slpcode` VARCHAR(255) NULL,
  `street` VARCHAR(255) NULL,
  `territory` VARCHAR(255) NULL,
  `tinNo` VARCHAR(255) NULL,
  `U_BillToAddress` VARCHAR(255) NULL,
  `U_BPGroup` VARCHAR(255) NULL,
  `U_ContactPerson` VARCHAR(255) NULL,
  `u_cost_center` INT NULL,
  `U_ctype` VARCHAR(255) NULL,
  `U_Disc1` DECIMAL(19,6) NULL,
  `U_Disc2` DECIMAL(19,6) NULL,
  `U_Disc3` DECIMAL(19,6) NULL,
  `U_Disc4` DECIMAL(19,6) NULL,
  `U_Discbase1` VARCHAR(255) NULL,
  `U_Discbase2` VARCHAR(255) NULL,
  `U_Discbase3` VARCHAR(255) NULL,
  `U_Discbase4` VARCHAR(255) NULL,
  `U_ShipToAddress` VARCHAR(255) NULL,
  `VatStatus` VARCHAR(255) NULL,
  `wTCode` VARCHAR(255) NULL,
  `WTLiable` INT NULL,
  `zipCode` VARCHAR(255) NULL,
  `accountBalance` DECIMAL(19,6) NULL,
  `deliveries` DECIMAL(19,6) NULL,
  `orders` DECIMAL(19,6) NULL,
  `opportunities` DECIMAL(19,6) NULL,
  PRIMARY KEY (`code`)
);

CREATE TABLE IF NOT EXISTS `serialtrans` (
  `transID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `expirationdate` DATETIME NULL,
  `fromModule` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `itemcode` VARCHAR(255) NULL,
  `LID` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `remqty` DECIMAL(19,6) NULL,
  `serialNo` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  PRIMARY KEY (`transID`)
);

CREATE TABLE IF NOT EXISTS `osri` (
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `expirationdate` DATETIME NULL,
  `isLayAway` INT NULL,
  `itemcode` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `remQty` DECIMAL(19,6) NULL,
  `serialNo` VARCHAR(255) NULL,
  `status` INT NULL,
  `sysserial` VARCHAR(255) NULL,
  `warehouseCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `vendor` (
  `code` VARCHAR(255) NOT NULL,
  `accountBalance` DECIMAL(19,6) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `address` VARCHAR(255) NULL,
  `commitmentLimit` DECIMAL(19,6) NULL,
  `creditLimit` DECIMAL(19,6) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `deliveries` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `ECVatGroup` VARCHAR(255) NULL,
  `email` VARCHAR(255) NULL,
  `fathercard` VARCHAR(255) NULL,
  `firstname` VARCHAR(255) NULL,
  `groupCode` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `lastname` VARCHAR(255) NULL,
  `listnum` INT NULL,
  `middlename` VARCHAR(255) NULL,
  `mobileNo` VARCHAR(255) NULL,
  `opportunities` VARCHAR(255) NULL,
  `orders` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `slpcode` VARCHAR(255) NULL,
  `tinNo` VARCHAR(255) NULL,
  `VatStatus` VARCHAR(255) NULL,
  `vendorname` VARCHAR(255) NULL,
  `wTCode` VARCHAR(255) NULL,
  `WTLiable` INT NULL,
  PRIMARY KEY (`code`)
);

CREATE TABLE IF NOT EXISTS `warehouse` (
  `warehouseCode` VARCHAR(255) NOT NULL,
  `addedByUser` VARCHAR(255) NULL,
  `bldngFlrRm` VARCHAR(255) NULL,
  `block` VARCHAR(255) NULL,
  `city` VARCHAR(255) NULL,
  `clearingWhse` VARCHAR(255) NULL,
  `country` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `gln` VARCHAR(255) NULL,
  `isactive` INT NULL,
  `isMain` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `province` VARCHAR(255) NULL,
  `state` VARCHAR(255) NULL,
  `streetNo` VARCHAR(255) NULL,
  `streetPOBox` VARCHAR(255) NULL,
  `tin` VARCHAR(255) NULL,
  `warehouseName` VARCHAR(255) NULL,
  `zipCode` VARCHAR(255) NULL,
  PRIMARY KEY (`warehouseCode`)
);

CREATE TABLE IF NOT EXISTS `taxgroup` (
  `account` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `category` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `effecDate` DATETIME NULL,
  `isactive` INT NULL,
  `name` VARCHAR(255) NULL,
  `rate` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `dimension` (
  `dimcode` INT NOT NULL,
  `dimActive` INT NULL,
  `DimDesc` VARCHAR(255) NULL,
  `dimName` VARCHAR(255) NULL,
  `dtLastModified` DATETIME NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  PRIMARY KEY (`dimcode`)
);

CREATE TABLE IF NOT EXISTS `bomrawmaterials` (
  `rawID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `isActive` INT NULL,
  `issueMethod` VARCHAR(255) NULL,
  `itemcode` VARCHAR(255) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `rawType` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoM` VARCHAR(255) NULL,
  `warehouse` VARCHAR(255) NULL,
  PRIMARY KEY (`rawID`)
);

CREATE TABLE IF NOT EXISTS `paymentterms` (
  `addedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `DueDateBasedOn` VARCHAR(255) NULL,
  `isactive` INT NULL,
  `NoOfInstallments` INT NULL,
  `paymentTypeCode` VARCHAR(255) NULL,
  `StartDays` INT NULL,
  `StartMonths` INT NULL
);

CREATE TABLE IF NOT EXISTS `itembranch` (
  `brcode` VARCHAR(255) NULL,
  `forPick` DECIMAL(19,6) NULL DEFAULT 0,
  `isComitted` DECIMAL(19,6) NULL DEFAULT 0,
  `itemcode` VARCHAR(255) NULL,
  `onHand` DECIMAL(19,6) NULL DEFAULT 0,
  `onOrder` DECIMAL(19,6) NULL DEFAULT 0,
  `stat` INT NULL,
  `warehouse` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `invoicel` (
  `invlID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineNum` INT NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `pickedQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `U_ADetail` TEXT NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  `wTax` VARCHAR(255) NULL,
  `WtaxAmount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`invlID`)
);

CREATE TABLE IF NOT EXISTS `branch` (
  `brCode` VARCHAR(255) NOT NULL,
  `brnme` VARCHAR(255) NULL,
  `Type` VARCHAR(255) NULL,
  PRIMARY KEY (`brCode`)
);

CREATE TABLE IF NOT EXISTS `invoiceh` (
  `addedByuser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL,
  `billToAddress` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `childBP` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `downpayment` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `invType` VARCHAR(255) NULL,
  `lastmodifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `shipToAddress` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `U_ForPicking` VARCHAR(255) NULL,
  `U_PORefNo` VARCHAR(255) NULL,
  `U_SINo` VARCHAR(255) NULL,
  `wtaxamount` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `salesorderh` (
  `addedByUser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `billToAddress` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `childBP` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customercontactPerson` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountPercentage` DECIMAL(19,6) NULL,
  `display` VARCHAR(255) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `shipToAddress` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `U_DtTagged` DATETIME NULL,
  `U_ForPicking` VARCHAR(255) NULL,
  `U_PORefNo` VARCHAR(255) NULL,
  `U_SINo` VARCHAR(255) NULL,
  `U_taggedByUser` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `oudf` (
  `tableID` VARCHAR(255) NULL,
  `fieldID` INT NULL,
  `aliasID` VARCHAR(255) NULL,
  `descr` VARCHAR(255) NULL,
  `datatype` VARCHAR(255) NULL,
  `structureType` VARCHAR(255) NULL,
  `typeSize` VARCHAR(255) NULL,
  `validationType` VARCHAR(255) NULL,
  `notNull` VARCHAR(255) NULL,
  `isIndex` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `dtAdded` DATETIME NULL,
  `addedByUser` VARCHAR(255) NULL,
  `dtLastModified` DATETIME NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `dtDeleted` DATETIME NULL,
  `deletedByUser` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `prclst` (
  `brcode` VARCHAR(255) NULL,
  `dtEfFrom` DATETIME NULL,
  `dtEfTo` DATETIME NULL,
  `itemcode` VARCHAR(255) NULL,
  `listname` VARCHAR(255) NULL,
  `mrkuppercent` DECIMAL(19,6) NULL,
  `oldprice` DECIMAL(19,6) NULL,
  `price` DECIMAL(19,6) NULL,
  `pricelist` VARCHAR(255) NULL,
  `specialprice` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `salesorderl` (
  `solID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `closedReason` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineNum` INT NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `pickedQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`solID`)
);

CREATE TABLE IF NOT EXISTS `udf1` (
  `descr` VARCHAR(255) NULL,
  `fieldID` VARCHAR(255) NULL,
  `fldvalue` VARCHAR(255) NULL,
  `indexID` INT NULL,
  `tableID` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `rptlout` (
  `layoutID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `author` VARCHAR(255) NULL,
  `crystalPath` VARCHAR(255) NULL,
  `crystalReportName` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `docType` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `layoutName` VARCHAR(255) NULL,
  `moduleID` VARCHAR(255) NULL,
  `reportType` VARCHAR(255) NULL,
  `spName` VARCHAR(255) NULL,
  PRIMARY KEY (`layoutID`)
);

CREATE TABLE IF NOT EXISTS `users` (
  `userid` INT NOT NULL AUTO_INCREMENT,
  `admin` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `defaultWarehouse` VARCHAR(255) NULL,
  `departmentCode` VARCHAR(255) NULL,
  `inactive` INT NULL,
  `pswrd` VARBINARY(255) NULL,
  `roleID` INT NULL,
  `U_AllowPoFrgn` VARCHAR(255) NULL,
  `U_FilterWHSE` VARCHAR(255) NULL,
  `U_SHRM` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `usernm` VARCHAR(255) NULL,
  PRIMARY KEY (`userid`)
);

CREATE TABLE IF NOT EXISTS `costcenter` (
  `addedByuser` VARCHAR(255) NULL,
  `ccTypeCode` VARCHAR(255) NULL,
  `dimcode` VARCHAR(255) NULL,
  `DimDesc` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `grpCode` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `locked` INT NULL,
  `prcCode` VARCHAR(255) NULL,
  `prcName` VARCHAR(255) NULL,
  `validFrom` DATETIME NULL,
  `validTo` DATETIME NULL
);

CREATE TABLE IF NOT EXISTS `deliveryh` (
  `delID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `billToAddress` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `childBP` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `display` VARCHAR(255) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `drNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `pickID` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `shipToAddress` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `U_PORefNo` VARCHAR(255) NULL,
  `U_SINo` VARCHAR(255) NULL,
  PRIMARY KEY (`delID`)
);

CREATE TABLE IF NOT EXISTS `apinvoicel` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountAmount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  `wTax` VARCHAR(255) NULL,
  `WtaxAmount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`ID`)
);

CREATE TABLE IF NOT EXISTS `oact` (
  `acctCode` VARCHAR(255) NULL,
  `acctName` VARCHAR(255) NULL,
  `Finanse` VARCHAR(255) NULL,
  `Postable` VARCHAR(255) NULL,
  `validFor` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `salesemp` (
  `brcode` VARCHAR(255) NULL,
  `inactive` INT NULL,
  `sempcd` VARCHAR(255) NULL,
  `sempnm` VARCHAR(255) NULL,
  `U_SalesEmpCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `warehousecontrolh` (
  `code` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `username` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `warehousecontroll` (
  `code` VARCHAR(255) NULL,
  `id` INT NULL,
  `itemGroupCode` INT NULL,
  `whsecode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `apinvoiceh` (
  `addedByUser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountpaid` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `downpayment` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `invType` VARCHAR(255) NULL,
  `lastmodifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `referrenceNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totaldue` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `VendorRefNo` VARCHAR(255) NULL,
  `wtaxamount` DECIMAL(19,6) NULL,
  `vendorContactPerson` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `currencies` (
  `addedByUser` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `currencyName` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isactive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `deliveryl` (
  `dellID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`dellID`)
);

CREATE TABLE IF NOT EXISTS `purchaseorderh` (
  `addedByUser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `PurchaseOrderReference` VARCHAR(255) NULL,
  `PurchaseRequisition` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL,
  `vendorContactPerson` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `purchaseorderl` (
  `polID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `linenum` INT NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`polID`)
);

CREATE TABLE IF NOT EXISTS `generalsettings` (
  `CopyFromSOinARI` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `CustomerCodeAutoIncrement` VARCHAR(255) NULL,
  `customSOTagging` VARCHAR(255) NULL,
  `DELShowAddItem` VARCHAR(255) NULL,
  `DELShowPrice` VARCHAR(255) NULL,
  `FilterFRGN` VARCHAR(255) NULL,
  `FilterWHSE` VARCHAR(255) NULL,
  `ForcedPickAndPack` VARCHAR(255) NULL,
  `GoodsIssueShowPriceGlaccount` VARCHAR(255) NULL,
  `grpopaidonly` VARCHAR(255) NULL,
  `GRPORequireUpload` VARCHAR(255) NULL,
  `GRPOShowAddItem` VARCHAR(255) NULL,
  `GRPOShowPrice` VARCHAR(255) NULL,
  `GRShowPriceGlaccount` VARCHAR(255) NULL,
  `HasSOTagging` VARCHAR(255) NULL,
  `PickAndPackSelectAllWrhse` VARCHAR(255) NULL,
  `QFormatPercent` VARCHAR(255) NULL,
  `QFormatPrice` VARCHAR(255) NULL,
  `QFormatQty` VARCHAR(255) NULL,
  `ReturnAllowSerialWithNoHistory` VARCHAR(255) NULL,
  `rolenumfortech` VARCHAR(255) NULL,
  `SOAllowZeroDoc` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `withholdingtax` (
  `account` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `BaseType` VARCHAR(255) NULL,
  `category` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `effecDate` DATETIME NULL,
  `isActive` INT NULL,
  `OffclCode` VARCHAR(255) NULL,
  `PrctBsAmnt` DECIMAL(19,6) NULL,
  `Rate` DECIMAL(19,6) NULL,
  `RoundType` VARCHAR(255) NULL,
  `wtcode` VARCHAR(255) NULL,
  `WtName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `grpol` (
  `grpolID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountAmount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrcode` VARCHAR(255) NULL,
  `ocrcode2` VARCHAR(255) NULL,
  `ocrcode3` VARCHAR(255) NULL,
  `ocrcode4` VARCHAR(255) NULL,
  `ocrcode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`grpolID`)
);

CREATE TABLE IF NOT EXISTS `arcreditmemol` (
  `invlID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `itemsperunit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  `wTax` VARCHAR(255) NULL,
  `WtaxAmount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`invlID`)
);

CREATE TABLE IF NOT EXISTS `grpoh` (
  `grpoID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `id` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `PurchaseOrderReference` VARCHAR(255) NULL,
  `PurchaseRequisition` VARCHAR(255) NULL,
  `receivingSlip` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL,
  `vendorContactPerson` VARCHAR(255) NULL,
  PRIMARY KEY (`grpoID`)
);

CREATE TABLE IF NOT EXISTS `pricelist` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `isactive` INT NULL,
  `listname` VARCHAR(255) NULL,
  `listnum` INT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `invh` (
  `invhID` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `brcust` VARCHAR(255) NULL,
  `custadd` VARCHAR(255) NULL,
  `custEmail` VARCHAR(255) NULL,
  `custname` VARCHAR(255) NULL,
  `custno` VARCHAR(255) NULL,
  `discountApprovedBy` VARCHAR(255) NULL,
  `docttl` DECIMAL(19,6) NULL,
  `invno` VARCHAR(255) NULL,
  `orno` VARCHAR(255) NULL,
  `paytype` VARCHAR(255) NULL,
  `plan` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `saleper` VARCHAR(255) NULL,
  `simcard` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  PRIMARY KEY (`invhID`)
);

CREATE TABLE IF NOT EXISTS `inventorymovement` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `beginQty` DECIMAL(19,6) NULL,
  `CurrencyCode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `endQty` DECIMAL(19,6) NULL,
  `fromModule` VARCHAR(255) NULL,
  `InQty` DECIMAL(19,6) NULL,
  `itemcode` VARCHAR(255) NULL,
  `itemname` VARCHAR(255) NULL,
  `lineID` VARCHAR(255) NULL,
  `OutQty` DECIMAL(19,6) NULL,
  `serialNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `warehouseCode` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `manufacturer` (
  `code` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `isactive` INT NULL
);

CREATE TABLE IF NOT EXISTS `ardownpaymentinvoiceh` (
  `addedByuser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL,
  `billToAddress` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByUser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `downpayment` DECIMAL(19,6) NULL,
  `dpm` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `invType` VARCHAR(255) NULL,
  `LastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remainingDP` DECIMAL(19,6) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `shipToAddress` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `wtaxamount` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `withholdingTax` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `salesquotationl` (
  `sqlid` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `closedReason` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `isFreeItem` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `WarrntTmpl` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`sqlid`)
);

CREATE TABLE IF NOT EXISTS `goodsreturnl` (
  `grlID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `itemsperunit` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  PRIMARY KEY (`grlID`)
);

CREATE TABLE IF NOT EXISTS `uom` (
  `UoMEntry` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `UoMName` VARCHAR(255) NULL,
  PRIMARY KEY (`UoMEntry`)
);

CREATE TABLE IF NOT EXISTS `apcreditmemoh` (
  `addedByuser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `display` VARCHAR(255) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `downpayment` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `invType` VARCHAR(255) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL,
  `wtaxamount` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `apcreditmemol` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` INT NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountamount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  `wTax` VARCHAR(255) NULL,
  `WtaxAmount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`ID`)
);

CREATE TABLE IF NOT EXISTS `fileattachment` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedbyUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `file` VARCHAR(255) NULL,
  `FilePath` VARCHAR(255) NULL,
  `parentModule` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `invl` (
  `brcode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `linettl` DECIMAL(19,6) NULL,
  `price` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatamt` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `invoicedp` (
  `addedByUser` VARCHAR(255) NULL,
  `appliedDP` DECIMAL(19,6) NULL,
  `dpTransNo` VARCHAR(255) NULL,
  `dtadded` DATETIME NULL,
  `invTransNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `outgoingpaymenth` (
  `amntchange` DECIMAL(19,6) NULL,
  `amntdue` DECIMAL(19,6) NULL,
  `amntpaid` DECIMAL(19,6) NULL,
  `amntrec` DECIMAL(19,6) NULL,
  `apinvoicetransno` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `docdisc` DECIMAL(19,6) NULL,
  `documentDate` DATETIME NULL,
  `incomingStat` VARCHAR(255) NULL,
  `referenceNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `transdate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `draftNo` VARCHAR(255) NULL,
  `approvalStat` INT NULL
);

CREATE TABLE IF NOT EXISTS `purchasequotationl` (
  `lineID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lineID`)
);

CREATE TABLE IF NOT EXISTS `returnh` (
  `delID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `returnType` VARCHAR(255) NULL,
  `salesPerson` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  PRIMARY KEY (`delID`)
);

CREATE TABLE IF NOT EXISTS `returnl` (
  `dellID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `returnReason` VARCHAR(255) NULL,
  `serNo` DECIMAL(19,6) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`dellID`)
);

CREATE TABLE IF NOT EXISTS `salesquotationh` (
  `addedByUser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `billToAddress` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `childBP` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `shipToAddress` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `serialbatchinventorymovement` (
  `addedByUser` VARCHAR(255) NULL,
  `beginQty` DECIMAL(19,6) NULL,
  `CurrencyCode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `endQty` DECIMAL(19,6) NULL,
  `fromModule` VARCHAR(255) NULL,
  `InQty` DECIMAL(19,6) NULL,
  `itemcode` VARCHAR(255) NULL,
  `itemname` VARCHAR(255) NULL,
  `lineID` VARCHAR(255) NULL,
  `OutQty` DECIMAL(19,6) NULL,
  `serialNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `warehouseCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `arcreditmemoh` (
  `addedByuser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerRefNo` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `downpayment` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `invType` VARCHAR(255) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `wtaxamount` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `department` (
  `DepartmentCode` VARCHAR(255) NOT NULL,
  `addedByUser` VARCHAR(255) NULL,
  `departmentName` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `isactive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  PRIMARY KEY (`DepartmentCode`)
);

CREATE TABLE IF NOT EXISTS `goodsreturnh` (
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `freight` DECIMAL(19,6) NULL,
  `GRPOReference` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `PurchaseOrderReference` VARCHAR(255) NULL,
  `purchaseRequisition` VARCHAR(255) NULL,
  `receivingSlip` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL,
  `vendorContactPerson` VARCHAR(255) NULL,
  `approvalStat` INT NULL
);

CREATE TABLE IF NOT EXISTS `purchaserequesth` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `department` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `refNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `usercode` VARCHAR(255) NULL,
  `validUntilDate` DATETIME NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `qfields` (
  `fieldName` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `moduleID` VARCHAR(255) NULL,
  `queryString` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `trout` (
  `troutID` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `fromWarehouse` VARCHAR(255) NULL,
  `nobox` INT NULL,
  `prfNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tobrncd` VARCHAR(255) NULL,
  `tobrnnm` VARCHAR(255) NULL,
  `toWarehouse` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  PRIMARY KEY (`troutID`)
);

CREATE TABLE IF NOT EXISTS `aprocurementl` (
  `lineID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `departmentCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lineID`)
);

CREATE TABLE IF NOT EXISTS `customeraddress` (
  `lineNum` INT NOT NULL AUTO_INCREMENT,
  `Address` VARCHAR(255) NULL,
  `AdresType` VARCHAR(255) NULL,
  `block` VARCHAR(255) NULL,
  `CardCode` VARCHAR(255) NULL,
  `city` VARCHAR(255) NULL,
  `country` VARCHAR(255) NULL,
  `state` VARCHAR(255) NULL,
  `street` VARCHAR(255) NULL,
  `zipcode` VARCHAR(255) NULL,
  PRIMARY KEY (`lineNum`)
);

CREATE TABLE IF NOT EXISTS `equipmentcard` (
  `insID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `block` VARCHAR(255) NULL,
  `building` VARCHAR(255) NULL,
  `city` VARCHAR(255) NULL,
  `cntctPhone` VARCHAR(255) NULL,
  `contactCod` INT NULL,
  `country` VARCHAR(255) NULL,
  `custmrName` VARCHAR(255) NULL,
  `customerCode` VARCHAR(255) NULL,
  `delivery` VARCHAR(255) NULL,
  `deliveryNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtFirstPM` DATETIME NULL,
  `dtFourthPM` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `dtSecondPM` DATETIME NULL,
  `dtThirdPM` DATETIME NULL,
  `instLction` VARCHAR(255) NULL,
  `internalSN` VARCHAR(255) NULL,
  `invoice` VARCHAR(255) NULL,
  `invoiceNum` INT NULL,
  `isActive` INT NULL,
  `itemCode` VARCHAR(255) NULL,
  `itemGroup` DECIMAL(19,6) NULL,
  `itemName` VARCHAR(255) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `manufDate` DATETIME NULL,
  `manufSN` VARCHAR(255) NULL,
  `state` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `street` VARCHAR(255) NULL,
  `technician` VARCHAR(255) NULL,
  `territory` VARCHAR(255) NULL,
  `warranty` VARCHAR(255) NULL,
  `warrantyTemplate` VARCHAR(255) NULL,
  `wrrntyEnd` VARCHAR(255) NULL,
  `wrrntyStrt` VARCHAR(255) NULL,
  `zip` VARCHAR(255) NULL,
  PRIMARY KEY (`insID`)
);

CREATE TABLE IF NOT EXISTS `itemgroup` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL DEFAULT '',
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `shortName` VARCHAR(255) NULL DEFAULT '',
  `U_leadtime` DECIMAL(19,6) NULL,
  `U_orderinterval` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `paymenttermsschedule` (
  `days` INT NULL,
  `months` INT NULL,
  `paymentTermsCode` VARCHAR(255) NULL,
  `percentage` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `procurementh` (
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `budgetYear` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByUser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `departmentCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL,
  `vendorContactPerson` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `procurementl` (
  `bomClass` VARCHAR(255) NULL,
  `bomID` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineID` INT NOT NULL AUTO_INCREMENT,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lineID`)
);

CREATE TABLE IF NOT EXISTS `purchaserequestl` (
  `lineID` INT NOT NULL AUTO_INCREMENT,
  `basedfrom` VARCHAR(255) NULL,
  `basedTransno` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL DEFAULT 0,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lineID`)
);

CREATE TABLE IF NOT EXISTS `ugp1` (
  `lineNum` INT NULL,
  `ugpEntry` VARCHAR(255) NULL,
  `UoMEntry` VARCHAR(255) NULL,
  `baseQty` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `ardownpaymentinvoicel` (
  `invlID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `discountAmount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL DEFAULT '',
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL DEFAULT '1',
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openqty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL DEFAULT 0,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  `Wtax` VARCHAR(255) NULL,
  `WtaxAmount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`invlID`)
);

CREATE TABLE IF NOT EXISTS `invoiceschedule` (
  `addedByUser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountDue` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `duedate` DATETIME NULL,
  `invType` VARCHAR(255) NULL,
  `sched` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `purchasequotationh` (
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByuser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `display` VARCHAR(255) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transdate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorCode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `apdownpaymentinvoiceh` (
  `addedByuser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByUser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `downpayment` DECIMAL(19,6) NULL,
  `dpm` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `invType` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remainingDP` DECIMAL(19,6) NULL,
  `remarks` TEXT NULL,
  `salesPerson` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL,
  `wtaxamount` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `withholdingTax` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL
);

CREATE TABLE IF NOT EXISTS `gissuel` (
  `gissuelID` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `fromwarehouse` VARCHAR(255) NULL,
  `glaccount` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `uomCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`gissuelID`)
);

CREATE TABLE IF NOT EXISTS `greceiptl` (
  `greceiptlID` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `glAccount` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `toWarehouse` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `uomCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`greceiptlID`)
);

CREATE TABLE IF NOT EXISTS `picklistl` (
  `lid` INT NOT NULL AUTO_INCREMENT,
  `bpcode` VARCHAR(255) NULL,
  `itemcode` VARCHAR(255) NULL,
  `ItemsPerUnit` DECIMAL(19,6) NULL,
  `lineID` VARCHAR(255) NULL,
  `parentID` INT NULL,
  `pickedQty` DECIMAL(19,6) NULL,
  `refNo` VARCHAR(255) NULL,
  `releasedQty` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL,
  `transType` VARCHAR(255) NULL,
  `uomcode` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lid`)
);

CREATE TABLE IF NOT EXISTS `productionorderh` (
  `addedByuser` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `byProductNo` VARCHAR(255) NULL,
  `byProductQty` DECIMAL(19,6) NULL DEFAULT 0,
  `closedByUser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `completedQty` DECIMAL(19,6) NULL DEFAULT 0,
  `distributionRule` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `endDate` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `percentYield` DECIMAL(19,6) NULL,
  `plannedQty` DECIMAL(19,6) NULL,
  `plantCode` VARCHAR(255) NULL,
  `productionStat` VARCHAR(255) NULL,
  `productionType` VARCHAR(255) NULL,
  `productNo` VARCHAR(255) NULL,
  `projectcode` VARCHAR(255) NULL,
  `rejectedQty` DECIMAL(19,6) NULL DEFAULT 0,
  `remarks` TEXT NULL,
  `reWorkedQty` DECIMAL(19,6) NULL DEFAULT 0,
  `salesOrderNo` VARCHAR(255) NULL,
  `soCustomerName` VARCHAR(255) NULL,
  `soCustomerNo` VARCHAR(255) NULL,
  `startDate` DATETIME NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `UoMName` VARCHAR(255) NULL,
  `warehouse` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `receiptfromproductionl` (
  `lID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lineType` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `productionTransNo` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `transno` VARCHAR(255) NULL,
  `transType` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lID`)
);

CREATE TABLE IF NOT EXISTS `apinvoicewtax` (
  `AbsEntry` INT NOT NULL AUTO_INCREMENT,
  `Account` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `ApplAmnt` DECIMAL(19,6) NULL,
  `ApplAmntFC` DECIMAL(19,6) NULL,
  `ApplAmntSC` DECIMAL(19,6) NULL,
  `baseType` VARCHAR(255) NULL,
  `Category` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `Rate` DECIMAL(19,6) NULL,
  `RoundType` VARCHAR(255) NULL,
  `TaxbleAmnt` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL,
  `txblamntFC` DECIMAL(19,6) NULL,
  `txblamntSC` DECIMAL(19,6) NULL,
  `WTAmnt` DECIMAL(19,6) NULL,
  `wtamntFC` DECIMAL(19,6) NULL,
  `wtamntSC` DECIMAL(19,6) NULL,
  `wtcode` VARCHAR(255) NULL,
  PRIMARY KEY (`AbsEntry`)
);

CREATE TABLE IF NOT EXISTS `aprocurementh` (
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `budgetYear` VARCHAR(255) NULL,
  `buyer` VARCHAR(255) NULL,
  `closedByUser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `exchangerate` DECIMAL(19,6) NULL,
  `freight` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL,
  `vendorContactPerson` VARCHAR(255) NULL,
  `vendorRefNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `contracttemplate` (
  `addedByUser` VARCHAR(255) NULL,
  `CntrctType` VARCHAR(255) NULL,
  `Description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `Duration` VARCHAR(255) NULL,
  `FriEnabled` VARCHAR(255) NULL,
  `FriEnd` TIME NULL,
  `FriStart` TIME NULL,
  `InclHldays` VARCHAR(255) NULL,
  `InclParts` VARCHAR(255) NULL,
  `InclTravel` VARCHAR(255) NULL,
  `InclWork` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `MonEnabled` VARCHAR(255) NULL,
  `MonEnd` TIME NULL,
  `MonStart` TIME NULL,
  `Remark` TEXT NULL,
  `RemindUnit` VARCHAR(255) NULL,
  `RemindVal` VARCHAR(255) NULL,
  `Renewal` VARCHAR(255) NULL,
  `ResponsUnt` VARCHAR(255) NULL,
  `ResponsVal` VARCHAR(255) NULL,
  `SatEnabled` VARCHAR(255) NULL,
  `SatEnd` TIME NULL,
  `SatStart` TIME NULL,
  `SunEnabled` VARCHAR(255) NULL,
  `SunEnd` TIME NULL,
  `SunStrart` TIME NULL,
  `ThuEnabled` VARCHAR(255) NULL,
  `ThuEnd` TIME NULL,
  `ThuStart` TIME NULL,
  `TmpltName` VARCHAR(255) NULL,
  `TueEnabled` VARCHAR(255) NULL,
  `TueEnd` TIME NULL,
  `TueStart` TIME NULL,
  `WedEnabled` VARCHAR(255) NULL,
  `WedEnd` TIME NULL,
  `WedStart` TIME NULL
);

CREATE TABLE IF NOT EXISTS `gissueh` (
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `docReference` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `fromwarehouse` VARCHAR(255) NULL,
  `issuetype` VARCHAR(255) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `greceipth` (
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `docReference` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `issuetype` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `toWarehouse` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `inpay1` (
  `brcode` VARCHAR(255) NULL,
  `checkBranch` VARCHAR(255) NULL,
  `dtCheck` DATETIME NULL,
  `isbank` VARCHAR(255) NULL,
  `payamnt` DECIMAL(19,6) NULL,
  `payno` VARCHAR(255) NULL,
  `paytype` VARCHAR(255) NULL,
  `transCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `troutln` (
  `troutln` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `docref` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `fromWarehouse` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`troutln`)
);

CREATE TABLE IF NOT EXISTS `apdownpaymentinvoicel` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `basedfrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `basedtransno` VARCHAR(255) NULL,
  `bomClass` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUOM` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `ItemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `openQty` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatinc` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `inventorytransferl` (
  `troutln` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `fromwarehouse` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `uomCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`troutln`)
);

CREATE TABLE IF NOT EXISTS `jeh` (
  `transID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `baseRef` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `docDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `dueDate` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Origin` VARCHAR(255) NULL,
  `postingDate` DATETIME NULL,
  `ref1` VARCHAR(255) NULL,
  `ref2` VARCHAR(255) NULL,
  `ref3` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `TemplateType` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  PRIMARY KEY (`transID`)
);

CREATE TABLE IF NOT EXISTS `paytype` (
  `hold` DECIMAL(19,6) NULL,
  `paycd` VARCHAR(255) NULL,
  `paynm` VARCHAR(255) NULL,
  `pricelist` VARCHAR(255) NULL,
  `Type` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `receiptfromproductionh` (
  `addedByuser` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `childPO` VARCHAR(255) NULL,
  `completedQty` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `parentPO` VARCHAR(255) NULL,
  `plannedQty` DECIMAL(19,6) NULL,
  `productionTransNo` VARCHAR(255) NULL,
  `productionType` VARCHAR(255) NULL,
  `productNo` VARCHAR(255) NULL,
  `rejectedQty` DECIMAL(19,6) NULL,
  `reworkedQty` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `warehouse` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `alertnotification` (
  `code` INT NOT NULL AUTO_INCREMENT,
  `AlertType` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtOpened` DATETIME NULL,
  `fromModuleID` INT NULL,
  `fromUsercd` VARCHAR(255) NULL,
  `IsActive` INT NULL,
  `isOpened` INT NULL,
  `Priority` VARCHAR(255) NULL,
  `subject` VARCHAR(255) NULL,
  `toUsercd` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  `UserText` TEXT NULL,
  `wddcode` INT NULL,
  PRIMARY KEY (`code`)
);

CREATE TABLE IF NOT EXISTS `apinvoiceschedule` (
  `addedByUser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountDue` DECIMAL(19,6) NULL,
  `amountpaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `duedate` DATETIME NULL,
  `invType` VARCHAR(255) NULL,
  `sched` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `Vendorcode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `exch` (
  `brcode` VARCHAR(255) NULL,
  `brcust` VARCHAR(255) NULL,
  `docttl` DECIMAL(19,6) NULL,
  `hdiscount` DECIMAL(19,6) NULL,
  `hitemcd` VARCHAR(255) NULL,
  `hitemnm` VARCHAR(255) NULL,
  `hlinettl` DECIMAL(19,6) NULL,
  `hprice` DECIMAL(19,6) NULL,
  `hqty` DECIMAL(19,6) NULL,
  `hserno` VARCHAR(255) NULL,
  `rcustname` VARCHAR(255) NULL,
  `rcustno` VARCHAR(255) NULL,
  `reason` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `rinvno` VARCHAR(255) NULL,
  `rorno` VARCHAR(255) NULL,
  `rpaytype` VARCHAR(255) NULL,
  `rplan` VARCHAR(255) NULL,
  `rsimcard` VARCHAR(255) NULL,
  `rtransDate` DATETIME NULL,
  `rtransno` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `incomingpaymenth` (
  `addedByUser` VARCHAR(255) NULL,
  `amntchange` DECIMAL(19,6) NULL,
  `amntdue` DECIMAL(19,6) NULL,
  `amntpaid` DECIMAL(19,6) NULL,
  `amntrec` DECIMAL(19,6) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `docdisc` DECIMAL(19,6) NULL,
  `docType` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `GLBankTransfer` VARCHAR(255) NULL,
  `GLCash` VARCHAR(255) NULL,
  `GLCheque` VARCHAR(255) NULL,
  `incomingStat` VARCHAR(255) NULL,
  `invoiceTransNo` VARCHAR(255) NULL,
  `referenceNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `transdate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `draftNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `invcount` (
  `brcode` VARCHAR(255) NULL,
  `countType` INT NULL DEFAULT 0,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `invcountln` (
  `invCountLnID` INT NOT NULL AUTO_INCREMENT,
  `brCode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `fromWarehouse` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `stat` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `varianceCount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`invCountLnID`)
);

CREATE TABLE IF NOT EXISTS `inventorytransferh` (
  `troutID` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `fromwarehouse` VARCHAR(255) NULL,
  `nobox` INT NULL,
  `prfNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tobrncd` VARCHAR(255) NULL,
  `tobrnnm` VARCHAR(255) NULL,
  `toWarehouse` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  PRIMARY KEY (`troutID`)
);

CREATE TABLE IF NOT EXISTS `invoicewtax` (
  `AbsEntry` INT NOT NULL AUTO_INCREMENT,
  `Account` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `ApplAmnt` DECIMAL(19,6) NULL,
  `ApplAmntFC` DECIMAL(19,6) NULL,
  `ApplAmntSC` DECIMAL(19,6) NULL,
  `baseType` VARCHAR(255) NULL,
  `category` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `rate` DECIMAL(19,6) NULL,
  `RoundType` VARCHAR(255) NULL,
  `TaxbleAmnt` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL,
  `txblamntFC` DECIMAL(19,6) NULL,
  `txblamntSC` DECIMAL(19,6) NULL,
  `WTAmnt` DECIMAL(19,6) NULL,
  `wtamntFC` DECIMAL(19,6) NULL,
  `wtamntSC` DECIMAL(19,6) NULL,
  `wtcode` VARCHAR(255) NULL,
  PRIMARY KEY (`AbsEntry`)
);

CREATE TABLE IF NOT EXISTS `menu` (
  `menuID` INT NOT NULL,
  `CssFont` VARCHAR(255) NULL,
  `Description` VARCHAR(255) NULL,
  `isactive` INT NULL,
  `OrderNo` INT NULL,
  `parentMenuID` INT NULL,
  `tableHeader` VARCHAR(255) NULL,
  `title` VARCHAR(255) NULL,
  `url` VARCHAR(255) NULL,
  PRIMARY KEY (`menuID`)
);

CREATE TABLE IF NOT EXISTS `servicecall` (
  `callID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `AssignDate` DATETIME NULL,
  `assignee` VARCHAR(255) NULL,
  `AssignTime` DATETIME NULL,
  `callType` VARCHAR(255) NULL,
  `closedByUser` VARCHAR(255) NULL,
  `cntrctDate` DATETIME NULL,
  `collectAmount` DECIMAL(19,6) NULL,
  `contactCode` INT NULL,
  `contractID` VARCHAR(255) NULL,
  `customerAddress` VARCHAR(255) NULL,
  `customerCode` VARCHAR(255) NULL,
  `customerName` VARCHAR(255) NULL,
  `descrption` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `free_1` VARCHAR(255) NULL,
  `free_2` VARCHAR(255) NULL,
  `internalSN` VARCHAR(255) NULL,
  `isPMS` INT NULL,
  `isQueue` VARCHAR(255) NULL,
  `itemCode` VARCHAR(255) NULL,
  `itemGroup` VARCHAR(255) NULL,
  `itemName` VARCHAR(255) NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `manufSN` VARCHAR(255) NULL,
  `origin` VARCHAR(255) NULL,
  `priority` VARCHAR(255) NULL,
  `problemTyp` VARCHAR(255) NULL,
  `Queue` VARCHAR(255) NULL,
  `resolDate` DATETIME NULL,
  `resolOnDate` DATETIME NULL,
  `resolOnTime` DATETIME NULL,
  `resolTime` DATETIME NULL,
  `resolution` TEXT NULL,
  `respAssign` VARCHAR(255) NULL,
  `respByDate` DATETIME NULL,
  `respByTime` DATETIME NULL,
  `respOnDate` DATETIME NULL,
  `respOnTime` DATETIME NULL,
  `servcallTypID` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `subject` VARCHAR(255) NULL,
  `technician` VARCHAR(255) NULL,
  PRIMARY KEY (`callID`)
);

CREATE TABLE IF NOT EXISTS `apcreditmemoschedule` (
  `addedByUser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountDue` DECIMAL(19,6) NULL,
  `amountpaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `duedate` DATETIME NULL,
  `invType` VARCHAR(255) NULL,
  `sched` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorcode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `apinvoicedp` (
  `addedByUser` VARCHAR(255) NULL,
  `appliedDP` DECIMAL(19,6) NULL,
  `dpTransNo` VARCHAR(255) NULL,
  `dtadded` DATETIME NULL,
  `invTransNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `arcminvoicewtax` (
  `AbsEntry` INT NOT NULL AUTO_INCREMENT,
  `Account` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `ApplAmnt` DECIMAL(19,6) NULL,
  `ApplAmntFC` DECIMAL(19,6) NULL,
  `ApplAmntSC` DECIMAL(19,6) NULL,
  `baseType` VARCHAR(255) NULL,
  `category` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `rate` DECIMAL(19,6) NULL,
  `RoundType` VARCHAR(255) NULL,
  `TaxbleAmnt` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL,
  `txblamntFC` DECIMAL(19,6) NULL,
  `txblamntSC` DECIMAL(19,6) NULL,
  `WTAmnt` DECIMAL(19,6) NULL,
  `wtamntFC` DECIMAL(19,6) NULL,
  `wtamntSC` DECIMAL(19,6) NULL,
  `wtcode` VARCHAR(255) NULL,
  PRIMARY KEY (`AbsEntry`)
);

CREATE TABLE IF NOT EXISTS `banks` (
  `bankcode` VARCHAR(255) NULL,
  `BankID` INT NULL,
  `bankName` VARCHAR(255) NULL,
  `isActive` INT NULL
);

CREATE TABLE IF NOT EXISTS `customercontact` (
  `contactid` INT NOT NULL AUTO_INCREMENT,
  `code` VARCHAR(255) NULL,
  `customerCode` VARCHAR(255) NULL,
  `firstname` VARCHAR(255) NULL,
  `isactive` INT NULL,
  `lastname` VARCHAR(255) NULL,
  `middlename` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `position` VARCHAR(255) NULL,
  `tel1` VARCHAR(255) NULL,
  `tel2` VARCHAR(255) NULL,
  `title` VARCHAR(255) NULL,
  PRIMARY KEY (`contactid`)
);

CREATE TABLE IF NOT EXISTS `deposith` (
  `accountNo` VARCHAR(255) NULL,
  `amount` DECIMAL(19,6) NULL,
  `bankCode` VARCHAR(255) NULL,
  `bankRef` VARCHAR(255) NULL,
  `branch` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `cashAmount` DECIMAL(19,6) NULL,
  `cashGlaccount` VARCHAR(255) NULL,
  `customerCode` VARCHAR(255) NULL,
  `depositDate` DATETIME NULL,
  `glaccount` VARCHAR(255) NULL,
  `incomingStat` VARCHAR(255) NULL,
  `noofcheque` INT NULL,
  `payer` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `exchl` (
  `brcode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `linettl` DECIMAL(19,6) NULL,
  `price` DECIMAL(19,6) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `vatamt` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `issuerawmaterialsl` (
  `lID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `isActive` INT NULL,
  `issued` INT NULL,
  `issueMethod` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lineType` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `productionTransNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `unitprice` DECIMAL(19,6) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lID`)
);

CREATE TABLE IF NOT EXISTS `othertenders` (
  `tenderID` INT NOT NULL AUTO_INCREMENT,
  `glAccount` VARCHAR(255) NULL,
  `isCreditCard` INT NULL,
  `tenderName` VARCHAR(255) NULL,
  PRIMARY KEY (`tenderID`)
);

CREATE TABLE IF NOT EXISTS `picklisth` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `pickDate` DATETIME NULL,
  `picker` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `stat` VARCHAR(255) NULL,
  `usercode` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `productionorderl` (
  `polID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `available` DECIMAL(19,6) NULL,
  `BasedQty` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `isActive` INT NULL,
  `issued` INT NULL,
  `issueMethod` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lineType` VARCHAR(255) NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `plannedQty` DECIMAL(19,6) NULL,
  `transno` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoM` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`polID`)
);

CREATE TABLE IF NOT EXISTS `serviceteamh` (
  `teamID` INT NOT NULL AUTO_INCREMENT,
  `teamName` VARCHAR(255) NULL,
  PRIMARY KEY (`teamID`)
);

CREATE TABLE IF NOT EXISTS `stockcard` (
  `brcode` VARCHAR(255) NULL,
  `dateAdded` DATETIME NULL,
  `itemCode` VARCHAR(255) NULL,
  `serialNo` VARCHAR(255) NULL,
  `stat` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `trinh` (
  `trinID` INT NOT NULL AUTO_INCREMENT,
  `brcode` VARCHAR(255) NULL,
  `documentDate` DATETIME NULL,
  `fromWarehouse` VARCHAR(255) NULL,
  `nobox` INT NULL,
  `prfNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `tobrncd` VARCHAR(255) NULL,
  `tobrnnm` VARCHAR(255) NULL,
  `toWarehouse` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  PRIMARY KEY (`trinID`)
);

CREATE TABLE IF NOT EXISTS `apptemp1` (
  `UserID` INT NULL,
  `WtmCode` INT NULL
);

-- approval templates (QCore.QAccess.UserAccess): the template of a module, and each stage's approvers
CREATE TABLE IF NOT EXISTS `apptemp` (
  `wtmCode` INT NOT NULL AUTO_INCREMENT,
  `name` VARCHAR(255) NULL,
  `objType` INT NULL,
  `isActive` INT NULL,
  PRIMARY KEY (`wtmCode`)
);

CREATE TABLE IF NOT EXISTS `apptemp3` (
  `wtmCode` VARCHAR(255) NULL,
  `wstCode` VARCHAR(255) NULL,
  `UserID` INT NULL
);

CREATE TABLE IF NOT EXISTS `arcreditmemoschedule` (
  `addedByUser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountDue` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `duedate` DATETIME NULL,
  `invType` VARCHAR(255) NULL,
  `sched` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `bomproduct` (
  `bomID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `bomName` VARCHAR(255) NULL,
  `bomType` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `byProductNo` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `distRule` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `listNum` INT NULL,
  `percentYield` DECIMAL(19,6) NULL,
  `plannedAverageProductionSize` DECIMAL(19,6) NULL,
  `prodStandardCost` DECIMAL(19,6) NULL,
  `productNo` VARCHAR(255) NULL,
  `warehouse` VARCHAR(255) NULL,
  `xQty` DECIMAL(19,6) NULL,
  `yieldUoM` VARCHAR(255) NULL,
  PRIMARY KEY (`bomID`)
);

CREATE TABLE IF NOT EXISTS `bptax` (
  `bpType` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `wtCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `city` (
  `cityCode` VARCHAR(255) NULL,
  `cityName` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `provinceCode` VARCHAR(255) NULL,
  `ProvinceName` VARCHAR(255) NULL,
  `RegionCode` VARCHAR(255) NULL,
  `RegionName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `depositl` (
  `accountNo` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `amount` DECIMAL(19,6) NULL,
  `bank` VARCHAR(255) NULL,
  `branch` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `chequeNo` VARCHAR(255) NULL,
  `customer` VARCHAR(255) NULL,
  `duedate` DATETIME NULL,
  `stat` INT NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `goldtype` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `incomingpaymentl` (
  `ip1ID` INT NOT NULL AUTO_INCREMENT,
  `accountNo` VARCHAR(255) NULL,
  `addedbyuser` VARCHAR(255) NULL,
  `bankBranch` VARCHAR(255) NULL,
  `bankCode` VARCHAR(255) NULL,
  `bankname` VARCHAR(255) NULL,
  `bankTransferReference` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `cardname` VARCHAR(255) NULL,
  `chequeNo` VARCHAR(255) NULL,
  `dtBankTransfer` DATETIME NULL,
  `dtCheck` DATETIME NULL,
  `glAccount` VARCHAR(255) NULL,
  `isbank` VARCHAR(255) NULL,
  `isDeposit` INT NULL DEFAULT 0,
  `payamnt` DECIMAL(19,6) NULL,
  `paytype` VARCHAR(255) NULL,
  `tenderType` VARCHAR(255) NULL,
  `transcode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  PRIMARY KEY (`ip1ID`)
);

CREATE TABLE IF NOT EXISTS `incomingpaymentschedule` (
  `amountBalance` DECIMAL(19,6) NULL,
  `amountpaid` DECIMAL(19,6) NULL,
  `dueDate` DATETIME NULL,
  `InvAmount` DECIMAL(19,6) NULL,
  `invDate` DATETIME NULL,
  `invSched` VARCHAR(255) NULL,
  `invTransNo` VARCHAR(255) NULL,
  `invType` VARCHAR(255) NULL,
  `totalPayment` DECIMAL(19,6) NULL,
  `transno` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `inpay2` (
  `amntchange` DECIMAL(19,6) NULL,
  `amntdue` DECIMAL(19,6) NULL,
  `amntpaid` DECIMAL(19,6) NULL,
  `amntrec` DECIMAL(19,6) NULL,
  `docdisc` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `issuerawmaterialsh` (
  `addedByuser` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `childPO` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `parentPO` VARCHAR(255) NULL,
  `plannedQty` DECIMAL(19,6) NULL,
  `productionTransNo` VARCHAR(255) NULL,
  `productionType` VARCHAR(255) NULL,
  `productNo` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `UoMName` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `jel` (
  `Account` VARCHAR(255) NULL,
  `addedByuser` VARCHAR(255) NULL,
  `balDueCre` VARCHAR(255) NULL,
  `balDueDeb` VARCHAR(255) NULL,
  `balDueFCCre` VARCHAR(255) NULL,
  `balDueFCDeb` VARCHAR(255) NULL,
  `balDueSCCre` VARCHAR(255) NULL,
  `balDueSCDeb` VARCHAR(255) NULL,
  `basetAmount` DECIMAL(19,6) NULL,
  `ContraAct` VARCHAR(255) NULL,
  `Credit` DECIMAL(19,6) NULL,
  `Debit` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `DueDate` DATETIME NULL,
  `FCCredit` DECIMAL(19,6) NULL,
  `FCCurrency` VARCHAR(255) NULL,
  `FCDebit` DECIMAL(19,6) NULL,
  `isActive` INT NULL,
  `LineID` INT NULL,
  `LineMemo` TEXT NULL,
  `lType` INT NULL,
  `ocrcode` VARCHAR(255) NULL,
  `ocrcode2` VARCHAR(255) NULL,
  `ocrcode3` VARCHAR(255) NULL,
  `ocrcode4` VARCHAR(255) NULL,
  `ocrcode5` VARCHAR(255) NULL,
  `Ref1` VARCHAR(255) NULL,
  `Ref2` VARCHAR(255) NULL,
  `Ref3` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `SourceID` INT NULL,
  `SourceLine` VARCHAR(255) NULL,
  `SYSCred` DECIMAL(19,6) NULL,
  `SYSDeb` DECIMAL(19,6) NULL,
  `transID` VARCHAR(255) NULL,
  `vatAmount` DECIMAL(19,6) NULL,
  `vatCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `q_maingroup` (
  `code` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `q_mch` (
  `id` INT NOT NULL,
  `maingroup` VARCHAR(255) NULL,
  `itmgroup` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `addedByUser` VARCHAR(255) NULL,
  `inactive` INT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `refndh` (
  `brcode` VARCHAR(255) NULL,
  `cancelAmount` DECIMAL(19,6) NULL,
  `cashOut` VARCHAR(255) NULL,
  `CMNo` VARCHAR(255) NULL,
  `reason` VARCHAR(255) NULL,
  `rpayType` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `totalAmountRefund` DECIMAL(19,6) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `roles` (
  `roleID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `roleName` VARCHAR(255) NULL,
  PRIMARY KEY (`roleID`)
);

CREATE TABLE IF NOT EXISTS `servicevehicle` (
  `pID` INT NOT NULL AUTO_INCREMENT,
  `driverID` VARCHAR(255) NULL,
  `plateNo` VARCHAR(255) NULL,
  `plateType` VARCHAR(255) NULL,
  PRIMARY KEY (`pID`)
);

CREATE TABLE IF NOT EXISTS `uomconversion` (
  `altUoMCode` VARCHAR(255) NULL,
  `altUoMUnit` DECIMAL(19,6) NULL,
  `baseUoMCode` VARCHAR(255) NULL,
  `baseUoMUnit` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `acquisition` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `apdownpaymentinvoiceschedule` (
  `addedByUser` VARCHAR(255) NULL,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountDue` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `duedate` DATETIME NULL,
  `invType` VARCHAR(255) NULL,
  `sched` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `vendorCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `appstatus` (
  `comment` TEXT NULL,
  `CurrStep` VARCHAR(255) NULL,
  `dtadded` DATETIME NULL,
  `fromuserID` INT NULL,
  `MaxRejReqr` VARCHAR(255) NULL,
  `MaxReqr` VARCHAR(255) NULL,
  `objType` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL,
  `wddCode` VARCHAR(255) NULL,
  `wtmCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `ardownpaymentinvoiceschedule` (
  `addedByUser` VARCHAR(255) NULL,
  `amountbalance` DECIMAL(19,6) NULL,
  `amountDue` DECIMAL(19,6) NULL,
  `amountPaid` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `duedate` DATETIME NULL,
  `invType` VARCHAR(255) NULL,
  `sched` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `color` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `company` (
  `accreditationNo` VARCHAR(255) NULL,
  `address1` VARCHAR(255) NULL,
  `address2` VARCHAR(255) NULL,
  `address3` VARCHAR(255) NULL,
  `busstyle` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `providerAccDateIssued` DATETIME NULL,
  `providerAccreditationNo` VARCHAR(255) NULL,
  `providerAccValidUntil` DATETIME NULL,
  `providerAddress` VARCHAR(255) NULL,
  `providerName` VARCHAR(255) NULL,
  `providerPTDateIssued` DATETIME NULL,
  `providerPTUNo` VARCHAR(255) NULL,
  `providerPTValidUntil` DATETIME NULL,
  `providerTIN` VARCHAR(255) NULL,
  `tinNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `ctr1` (
  `contractID` VARCHAR(255) NULL,
  `EndDate` DATETIME NULL,
  `insID` INT NULL,
  `internalSN` VARCHAR(255) NULL,
  `itemcode` VARCHAR(255) NULL,
  `ItemGroup` VARCHAR(255) NULL,
  `itemName` VARCHAR(255) NULL,
  `ItmGrpName` VARCHAR(255) NULL,
  `line` INT NULL,
  `manufSN` VARCHAR(255) NULL,
  `StartDate` DATETIME NULL,
  `termDate` DATETIME NULL
);

CREATE TABLE IF NOT EXISTS `customergroup` (
  `groupCode` VARCHAR(255) NULL,
  `groupname` VARCHAR(255) NULL,
  `isactive` INT NULL
);

CREATE TABLE IF NOT EXISTS `design` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `dispatchh` (
  `addedByuser` VARCHAR(255) NULL,
  `approvalStat` INT NULL,
  `brcode` VARCHAR(255) NULL,
  `closedByUser` VARCHAR(255) NULL,
  `closedFromModule` VARCHAR(255) NULL,
  `deliveryDate` DATETIME NULL,
  `draftNo` VARCHAR(255) NULL,
  `driver` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtClosed` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `lastmodifiedByUser` VARCHAR(255) NULL,
  `plate` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `expensetype` (
  `expCode` VARCHAR(255) NULL,
  `expDesc` VARCHAR(255) NULL,
  `onHold` DECIMAL(19,6) NULL
);

CREATE TABLE IF NOT EXISTS `goodsissuetype` (
  `glaccount` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `typeCode` VARCHAR(255) NULL,
  `typename` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `goodsreceipttype` (
  `glaccount` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `typeCode` VARCHAR(255) NULL,
  `typename` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `itemclass` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `jewelrytype` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `karat` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `octr` (
  `ContractID` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `AtcEntry` VARCHAR(255) NULL,
  `Attachment` VARCHAR(255) NULL,
  `BPType` VARCHAR(255) NULL,
  `CntctCode` VARCHAR(255) NULL,
  `CntrcTmplt` VARCHAR(255) NULL,
  `CntrcType` VARCHAR(255) NULL,
  `CreateDate` DATETIME NULL,
  `CstmrCode` VARCHAR(255) NULL,
  `CstmrName` VARCHAR(255) NULL,
  `CTR1Count` DECIMAL(19,6) NULL,
  `deletedByuser` VARCHAR(255) NULL,
  `Descriptio` VARCHAR(255) NULL,
  `DocEntry` VARCHAR(255) NULL,
  `DocNum` INT NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtLastModified` DATETIME NULL,
  `Duration` VARCHAR(255) NULL,
  `EndDate` DATETIME NULL,
  `FriEnabled` VARCHAR(255) NULL,
  `FriEnd` VARCHAR(255) NULL,
  `FriStart` VARCHAR(255) NULL,
  `InclHldays` VARCHAR(255) NULL,
  `InclParts` VARCHAR(255) NULL,
  `InclTravel` VARCHAR(255) NULL,
  `InclWork` VARCHAR(255) NULL,
  `Instance` VARCHAR(255) NULL,
  `isActive` INT NULL,
  `lastModifiedByuser` VARCHAR(255) NULL,
  `MonEnabled` VARCHAR(255) NULL,
  `MonEnd` VARCHAR(255) NULL,
  `MonStart` VARCHAR(255) NULL,
  `Owner` VARCHAR(255) NULL,
  `OwnerCode` VARCHAR(255) NULL,
  `pmsVisit` VARCHAR(255) NULL,
  `pmxNoofVisit` INT NULL,
  `Remarks1` TEXT NULL,
  `Remarks2` TEXT NULL,
  `RemindFlg` VARCHAR(255) NULL,
  `RemindUnit` VARCHAR(255) NULL,
  `RemindVal` DECIMAL(19,6) NULL,
  `RemTmDays` INT NULL,
  `Renewal` VARCHAR(255) NULL,
  `ResponseU` VARCHAR(255) NULL,
  `ResponseV` DECIMAL(19,6) NULL,
  `ResponsUnt` VARCHAR(255) NULL,
  `ResponsVal` DECIMAL(19,6) NULL,
  `ResTmHours` VARCHAR(255) NULL,
  `SatEnabled` VARCHAR(255) NULL,
  `SatEnd` VARCHAR(255) NULL,
  `SatStart` VARCHAR(255) NULL,
  `SrcDocType` VARCHAR(255) NULL,
  `SrvcType` VARCHAR(255) NULL,
  `StartDate` DATETIME NULL,
  `Status` VARCHAR(255) NULL,
  `SunEnabled` VARCHAR(255) NULL,
  `SunEnd` VARCHAR(255) NULL,
  `SunStrart` VARCHAR(255) NULL,
  `TermDate` DATETIME NULL,
  `ThuEnabled` VARCHAR(255) NULL,
  `ThuEnd` VARCHAR(255) NULL,
  `ThuStart` VARCHAR(255) NULL,
  `Transfered` VARCHAR(255) NULL,
  `TueEnabled` VARCHAR(255) NULL,
  `TueEnd` VARCHAR(255) NULL,
  `TueStart` VARCHAR(255) NULL,
  `WedEnabled` VARCHAR(255) NULL,
  `WedEnd` VARCHAR(255) NULL,
  `WedStart` VARCHAR(255) NULL,
  PRIMARY KEY (`ContractID`)
);

CREATE TABLE IF NOT EXISTS `outgoingpaymentschedule` (
  `amountbalance` DECIMAL(19,6) NULL,
  `amountpaid` DECIMAL(19,6) NULL,
  `dueDate` DATETIME NULL,
  `InvAmount` DECIMAL(19,6) NULL,
  `invDate` DATETIME NULL,
  `invSched` VARCHAR(255) NULL,
  `invTransNo` VARCHAR(255) NULL,
  `invType` VARCHAR(255) NULL,
  `totalPayment` DECIMAL(19,6) NULL,
  `transno` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `pmseth` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `firstPM` VARCHAR(255) NULL,
  `fourthPM` VARCHAR(255) NULL,
  `secondPM` VARCHAR(255) NULL,
  `setname` VARCHAR(255) NULL,
  `thirdPM` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `productionparent` (
  `docEntry` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `DocNum` INT NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `LoinProcessed` VARCHAR(255) NULL,
  `LoinReject` VARCHAR(255) NULL,
  `Plant` VARCHAR(255) NULL,
  `ProdDate` DATETIME NULL,
  `ProdDueDate` DATETIME NULL,
  `ProdNo` VARCHAR(255) NULL,
  `prodtype` VARCHAR(255) NULL,
  `Shift` VARCHAR(255) NULL,
  `Status` VARCHAR(255) NULL,
  PRIMARY KEY (`docEntry`)
);

CREATE TABLE IF NOT EXISTS `q_mcl` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `forecast` DECIMAL(19,6) NULL,
  `itmcode` VARCHAR(255) NULL,
  `leadtime` DECIMAL(19,6) NULL,
  `mch_id` INT NULL,
  `orderinterval` DECIMAL(19,6) NULL,
  `purchasinguom` VARCHAR(255) NULL,
  `U_APN1` VARCHAR(255) NULL,
  `U_APN2` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `q_plant` (
  `plantcode` VARCHAR(255) NULL,
  `plantName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `refndl` (
  `itemnm` VARCHAR(255) NULL,
  `serNo` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `retclosing` (
  `code` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `roleaccess` (
  `accessID` INT NOT NULL AUTO_INCREMENT,
  `accessType` VARCHAR(255) NULL,
  `addedByuser` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `moduleID` INT NULL,
  `roleID` INT NULL,
  PRIMARY KEY (`accessID`)
);

CREATE TABLE IF NOT EXISTS `salesopprtunity` (
  `OpprId` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `bpCode` VARCHAR(255) NULL,
  `bpContactCode` INT NULL,
  `CloPrcnt` DECIMAL(19,6) NULL,
  `CloseDate` DATETIME NULL,
  `dtAdded` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `grossProfit` DECIMAL(19,6) NULL,
  `grossProfitTotal` DECIMAL(19,6) NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `OpenDate` DATETIME NULL,
  `owner` VARCHAR(255) NULL,
  `potentialAmount` DECIMAL(19,6) NULL,
  `predictedClosing` DECIMAL(19,6) NULL,
  `predictedClosingDate` DATETIME NULL,
  `predictedClosingUOM` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `SlpCode` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `TerritoryID` INT NULL,
  `TerritoryName` VARCHAR(255) NULL,
  `weightedAmount` DECIMAL(19,6) NULL,
  PRIMARY KEY (`OpprId`)
);

CREATE TABLE IF NOT EXISTS `service` (
  `address` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `email` VARCHAR(255) NULL,
  `hitemcd` VARCHAR(255) NULL,
  `hitemnm` VARCHAR(255) NULL,
  `hserno` VARCHAR(255) NULL,
  `lastBranch` VARCHAR(255) NULL,
  `lastModifiedBy` VARCHAR(255) NULL,
  `lastStatus` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `rcustname` VARCHAR(255) NULL,
  `rcustno` VARCHAR(255) NULL,
  `rDate` DATETIME NULL,
  `remarks` TEXT NULL,
  `rinvno` VARCHAR(255) NULL,
  `rorno` VARCHAR(255) NULL,
  `rplan` VARCHAR(255) NULL,
  `rsimcard` VARCHAR(255) NULL,
  `rtransno` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  `telno` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `serviceiteneraryh` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `driver` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `joborderNo` VARCHAR(255) NULL,
  `teamID` VARCHAR(255) NULL,
  `vehicle` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `serviceiteneraryl` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `callID` VARCHAR(255) NULL,
  `joborderNo` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `soclosing` (
  `code` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `stonecolor` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `stonetype` (
  `addedByUser` VARCHAR(255) NULL,
  `code` VARCHAR(255) NULL,
  `deletedByUser` VARCHAR(255) NULL,
  `description` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtDeleted` DATETIME NULL,
  `dtlastModified` DATETIME NULL,
  `isActive` INT NULL,
  `lastModifiedByUser` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `trinl` (
  `lineID` INT NOT NULL AUTO_INCREMENT,
  `basedFrom` VARCHAR(255) NULL,
  `basedLineID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `fromwarehouse` VARCHAR(255) NULL,
  `itemcd` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `lnstatus` VARCHAR(255) NULL,
  `qty` DECIMAL(19,6) NULL,
  `serNo` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  `wrhse` VARCHAR(255) NULL,
  PRIMARY KEY (`lineID`)
);

CREATE TABLE IF NOT EXISTS `zip` (
  `cityCode` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `zipcode` VARCHAR(255) NULL,
  `zipid` INT NULL
);

CREATE TABLE IF NOT EXISTS `activity` (
  `activityID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `AttendUser` VARCHAR(255) NULL,
  `callID` VARCHAR(255) NULL,
  `CardCode` VARCHAR(255) NULL,
  `details` TEXT NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `priority` VARCHAR(255) NULL,
  `problemTyp` VARCHAR(255) NULL,
  `schedDate` VARCHAR(255) NULL,
  `servcallTypID` VARCHAR(255) NULL,
  `status` VARCHAR(255) NULL,
  PRIMARY KEY (`activityID`)
);

CREATE TABLE IF NOT EXISTS `apcminvoicewtax` (
  `addedByuser` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `apptemp2` (
  `sortID` INT NULL,
  `wstcode` VARCHAR(255) NULL,
  `wtmCode` VARCHAR(255) NULL,
  `MaxReqr` INT NULL,
  `MaxRejReqr` INT NULL
);

CREATE TABLE IF NOT EXISTS `bankhouse` (
  `account` VARCHAR(255) NULL,
  `bankCode` VARCHAR(255) NULL,
  `branch` VARCHAR(255) NULL,
  `isActive` INT NULL
);

CREATE TABLE IF NOT EXISTS `collectassignment` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `addedByuser` VARCHAR(255) NULL,
  `customerAddress` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customerContactPerson` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `dtAssign` DATETIME NULL,
  `stats` INT NULL,
  `usercd` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `costcentertype` (
  `isactive` INT NULL,
  `typeCode` VARCHAR(255) NULL,
  `typeName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `dispatchl` (
  `lid` INT NOT NULL AUTO_INCREMENT,
  `address` VARCHAR(255) NULL,
  `amountCollected` DECIMAL(19,6) NULL,
  `brcode` VARCHAR(255) NULL,
  `customercode` VARCHAR(255) NULL,
  `customername` VARCHAR(255) NULL,
  `customerrefNo` VARCHAR(255) NULL,
  `deltransno` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL,
  PRIMARY KEY (`lid`)
);

CREATE TABLE IF NOT EXISTS `einpay1` (
  `brcode` VARCHAR(255) NULL,
  `checkBranch` VARCHAR(255) NULL,
  `dtCheck` DATETIME NULL,
  `isbank` VARCHAR(255) NULL,
  `payamnt` DECIMAL(19,6) NULL,
  `payno` VARCHAR(255) NULL,
  `paytype` VARCHAR(255) NULL,
  `transcode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `einpay2` (
  `amntchange` DECIMAL(19,6) NULL,
  `amntdue` DECIMAL(19,6) NULL,
  `amntpaid` DECIMAL(19,6) NULL,
  `amntrec` DECIMAL(19,6) NULL,
  `docdisc` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `icoh` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `addedByUser` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `doctype` VARCHAR(255) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `freight` DECIMAL(19,6) NULL,
  `paymentTerms` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `selectedType` VARCHAR(255) NULL,
  `tax` DECIMAL(19,6) NULL,
  `totalBeforeDiscount` DECIMAL(19,6) NULL,
  `totalPaymentDue` DECIMAL(19,6) NULL,
  `transdate` DATETIME NULL,
  `transNo` VARCHAR(255) NULL,
  `type` VARCHAR(255) NULL,
  `vendorCode` VARCHAR(255) NULL,
  `weekBuffer` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
);

CREATE TABLE IF NOT EXISTS `icol` (
  `addedByUser` VARCHAR(255) NULL,
  `aveWeeklySales3mnths` DECIMAL(19,6) NULL,
  `basedfrom` VARCHAR(255) NULL,
  `basedTransNo` VARCHAR(255) NULL,
  `bomID` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `bufferLine` VARCHAR(255) NULL,
  `currencyCode` VARCHAR(255) NULL,
  `discount` DECIMAL(19,6) NULL,
  `draftNo` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `exchangeRate` DECIMAL(19,6) NULL,
  `inventoryUoM` VARCHAR(255) NULL,
  `isCommitted` VARCHAR(255) NULL,
  `itemCode` VARCHAR(255) NULL,
  `itemnm` VARCHAR(255) NULL,
  `itemsPerUnit` VARCHAR(255) NULL,
  `lineCurrency` VARCHAR(255) NULL,
  `lineNum` INT NULL,
  `lineTotalForeign` DECIMAL(19,6) NULL,
  `lineTotalLocal` DECIMAL(19,6) NULL,
  `OcrCode` VARCHAR(255) NULL,
  `OcrCode2` VARCHAR(255) NULL,
  `OcrCode3` VARCHAR(255) NULL,
  `OcrCode4` VARCHAR(255) NULL,
  `OcrCode5` VARCHAR(255) NULL,
  `Onhand` VARCHAR(255) NULL,
  `onOrder` VARCHAR(255) NULL,
  `overStock` DECIMAL(19,6) NULL,
  `serno` VARCHAR(255) NULL,
  `suggestedOrderPcs` VARCHAR(255) NULL,
  `suggestedOrderUoM` VARCHAR(255) NULL,
  `taxAmount` DECIMAL(19,6) NULL,
  `taxCode` VARCHAR(255) NULL,
  `TotalInventory` DECIMAL(19,6) NULL,
  `transNo` VARCHAR(255) NULL,
  `unitPrice` DECIMAL(19,6) NULL,
  `UoMCode` VARCHAR(255) NULL,
  `weeksSupply` DECIMAL(19,6) NULL,
  `wrhse` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `invcountfilter` (
  `code` VARCHAR(255) NULL,
  `filterType` VARCHAR(255) NULL,
  `transNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `oacp` (
  `LinkAct_2` VARCHAR(255) NULL,
  `LinkAct_3` VARCHAR(255) NULL,
  `PeriodCat` DATETIME NULL
);

CREATE TABLE IF NOT EXISTS `opportunitystage` (
  `Descript` VARCHAR(255) NULL,
  `Num` INT NULL,
  `StepId` INT NULL
);

CREATE TABLE IF NOT EXISTS `outgoingpaymentl` (
  `ip1ID` INT NOT NULL AUTO_INCREMENT,
  `accountNo` VARCHAR(255) NULL,
  `addedbyuser` VARCHAR(255) NULL,
  `bankBranch` VARCHAR(255) NULL,
  `bankCode` VARCHAR(255) NULL,
  `bankName` VARCHAR(255) NULL,
  `bankTransferReference` VARCHAR(255) NULL,
  `brcode` VARCHAR(255) NULL,
  `chequeNo` VARCHAR(255) NULL,
  `dtBankTransfer` DATETIME NULL,
  `dtCheck` DATETIME NULL,
  `glAccount` VARCHAR(255) NULL,
  `isbank` VARCHAR(255) NULL,
  `isDeposit` INT NULL DEFAULT 0,
  `payamnt` DECIMAL(19,6) NULL,
  `paytype` VARCHAR(255) NULL,
  `tenderType` VARCHAR(255) NULL,
  `transcode` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  PRIMARY KEY (`ip1ID`)
);

CREATE TABLE IF NOT EXISTS `pmsetl` (
  `customerCode` VARCHAR(255) NULL,
  `customerName` VARCHAR(255) NULL,
  `insID` VARCHAR(255) NULL,
  `parentID` VARCHAR(255) NULL,
  `serialNo` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `problemtype` (
  `isactive` INT NULL,
  `name` VARCHAR(255) NULL,
  `prblmTypID` INT NULL
);

CREATE TABLE IF NOT EXISTS `productionparent1` (
  `Activity` VARCHAR(255) NULL,
  `addedByUser` VARCHAR(255) NULL,
  `ChildPO` VARCHAR(255) NULL,
  `ChildPOProd` VARCHAR(255) NULL,
  `DentedQty` DECIMAL(19,6) NULL,
  `DentedWhsCode` VARCHAR(255) NULL,
  `docEntry` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `GoodQty` DECIMAL(19,6) NULL,
  `GoodWhsCode` VARCHAR(255) NULL,
  `ItemCode` VARCHAR(255) NULL,
  `ItemDescription` VARCHAR(255) NULL,
  `LineId` INT NULL,
  `ocrCode` VARCHAR(255) NULL,
  `ocrCode2` VARCHAR(255) NULL,
  `ocrCode3` VARCHAR(255) NULL,
  `ocrCode4` VARCHAR(255) NULL,
  `ocrCode5` VARCHAR(255) NULL,
  `OpenQty` DECIMAL(19,6) NULL,
  `prodType` VARCHAR(255) NULL,
  `Qty` DECIMAL(19,6) NULL,
  `ReceiptDate` DATETIME NULL,
  `RFP` VARCHAR(255) NULL,
  `SampleQty` DECIMAL(19,6) NULL,
  `SampleWhsCode` VARCHAR(255) NULL,
  `status` INT NULL,
  `UomCode` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `recontrans` (
  `reconid` INT NOT NULL AUTO_INCREMENT,
  `amountBalance` DECIMAL(19,6) NULL,
  `amountpaid` DECIMAL(19,6) NULL,
  `reconDate` DATETIME NULL,
  `reconStatus` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  PRIMARY KEY (`reconid`)
);

CREATE TABLE IF NOT EXISTS `reftransno` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `doctype` VARCHAR(255) NULL,
  `lastTransNo` VARCHAR(255) NULL,
  `user` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `salesopportunitystage` (
  `addedByUser` VARCHAR(255) NULL,
  `CloseDate` DATETIME NULL,
  `ClosePrcnt` DECIMAL(19,6) NULL,
  `dtAdded` DATETIME NULL,
  `isActive` INT NULL,
  `Line` VARCHAR(255) NULL,
  `MaxSumLoc` DECIMAL(19,6) NULL,
  `MaxSumSys` DECIMAL(19,6) NULL,
  `OpenDate` DATETIME NULL,
  `OpprId` VARCHAR(255) NULL,
  `SlpCode` VARCHAR(255) NULL,
  `Step_Id` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `servicecall_l` (
  `addedByUser` VARCHAR(255) NULL,
  `callID` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `internalSN` VARCHAR(255) NULL,
  `itemCode` VARCHAR(255) NULL,
  `itemName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `servicecalltype` (
  `isActive` INT NULL,
  `Name` VARCHAR(255) NULL,
  `servcallTypID` INT NULL
);

CREATE TABLE IF NOT EXISTS `servicetask` (
  `brcode` VARCHAR(255) NULL,
  `dtAdded` DATETIME NULL,
  `receivedBy` VARCHAR(255) NULL,
  `stat` VARCHAR(255) NULL,
  `taskDate` DATETIME NULL,
  `taskNo` VARCHAR(255) NULL,
  `taskNote` TEXT NULL,
  `taskOwner` VARCHAR(255) NULL,
  `transfrom` VARCHAR(255) NULL,
  `transno` VARCHAR(255) NULL,
  `transto` VARCHAR(255) NULL,
  `usercd` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `serviceteaml` (
  `teamID` VARCHAR(255) NULL,
  `userid` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `shift` (
  `shiftID` INT NULL,
  `shiftName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `territories` (
  `descript` VARCHAR(255) NULL,
  `isactive` INT NULL,
  `territryID` INT NULL
);

CREATE TABLE IF NOT EXISTS `transmaster` (
  `transCode` VARCHAR(255) NULL,
  `transName` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `trin` (
  `brcode` VARCHAR(255) NULL,
  `nobox` VARCHAR(255) NULL,
  `prfno` VARCHAR(255) NULL,
  `remarks` TEXT NULL,
  `status` VARCHAR(255) NULL,
  `transDate` DATETIME NULL,
  `transno` VARCHAR(255) NULL,
  `ttlqty` DECIMAL(19,6) NULL
);
