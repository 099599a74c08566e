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

-- 'WHSEMAIN' is the warehouse code the code itself writes (Delivery.2)
INSERT IGNORE INTO warehouse (warehouseCode, warehouseName, isMain, isactive, clearingWhse, dtAdded, addedByUser)
VALUES ('WHSEMAIN', 'Main Warehouse', 1, 1, 'N', now(), 'manager');

INSERT IGNORE INTO roles (roleID, roleName, isActive, dtAdded, addedByUser)
VALUES (1, 'Administrator', 1, now(), 'manager');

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

-- DimensionForm and the document forms find the dimensions by these names; all start inactive
INSERT IGNORE INTO dimension (dimcode, dimName, DimDesc, dimActive) VALUES
(1, 'Dimension 1', 'Dimension 1', 0),
(2, 'Dimension 2', 'Dimension 2', 0),
(3, 'Dimension 3', 'Dimension 3', 0),
(4, 'Dimension 4', 'Dimension 4', 0),
(5, 'Dimension 5', 'Dimension 5', 0);

-- the company profile: Site.Master shows its name, CompanyForm edits it
INSERT INTO company (code, name, address1, address2, address3, tinNo, accreditationNo, busstyle, providerName,
    providerAddress, providerTIN, providerAccreditationNo, providerPTUNo)
SELECT '001', 'BeldeTix', '', '', '', '', '', '', '', '', '', '', '' FROM DUAL
WHERE NOT EXISTS (SELECT 1 FROM company);
