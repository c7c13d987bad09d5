-- Sample data for the SQL Server stand-in (sqlserver.py): the setup database TPVSETUP and one
-- company, SHOP_2026 (year 2026), both restored from the program's template. Run it in the
-- program's folder, where Resources/ lies.
RESTORE DATABASE [TPVSETUP] FROM DISK = 'Resources/TPVTEMP.BAK' WITH MOVE 'TPVTEMP' TO 'C:\TSDATA\SQLData\TPVSETUP.mdf', MOVE 'TPVTEMP_log' TO 'C:\TSDATA\SQLData\TPVSETUP_log.ldf', REPLACE;
USE [TPVSETUP]
:r Resources/TPVSETUP.sql
INSERT INTO [tblCompany] VALUES ('SHOP_2026', 'Corner Shop', 'False', 'True', 'C001');

RESTORE DATABASE [TPVSHOP_2026] FROM DISK = 'Resources/TPVTEMP.BAK' WITH MOVE 'TPVTEMP' TO 'C:\TSDATA\SQLData\TPVSHOP_2026.mdf', MOVE 'TPVTEMP_log' TO 'C:\TSDATA\SQLData\TPVSHOP_2026_log.ldf', REPLACE;
USE [TPVSHOP_2026]
:r Resources/Tables.sql
INSERT INTO [tblCompanyMaster] VALUES ('SHOP_2026', '2026-01-01', '2026-12-31', NULL, 0);
INSERT INTO [tblSettings] VALUES (0, 1, 1);
INSERT INTO [tblUserGroup] VALUES (1);
INSERT INTO [tblUser] VALUES (1);
INSERT INTO [tblAccountGroup] VALUES ('Assets');
INSERT INTO [tblCategories] VALUES ('General');
INSERT INTO [tblPriceList] VALUES ('Retail');
INSERT INTO [tblPriceListDetail] VALUES ('Retail 1');
INSERT INTO [tblEmployeeMaster] VALUES ('Anna');
INSERT INTO [tblMnf] VALUES ('Acme');
INSERT INTO [tblCostCenter] VALUES ('Main');
INSERT INTO [tblArea] VALUES ('Town');
INSERT INTO [tblSize] VALUES ('M');
INSERT INTO [tblVchType] VALUES ('Sales');
INSERT INTO [tblUnit] VALUES ('Nos');
INSERT INTO [tblUserPermissions] VALUES ('All');

-- Items 1, 2 and 3 end the year at +10, -5 and 0; item 1's sale has no batch until the year end
-- fills it in.
INSERT INTO [tblItemMaster] VALUES (1), (2), (3);
INSERT INTO [tblBatch] VALUES (1, 1, 'PR', 'B1'), (2, 2, 'MNF', 'B2'), (3, 3, 'WS', 'B3');
INSERT INTO [tblStockHistory] ([StockHisId], [VchType], [VchDate], [ItemID], [BatchId], [BatchType], [BatchCode], [SerialNo], [Size], [QtyIN], [QtyOut], [PRate], [SRate], [CRate], [MRP], [CostCenterId]) VALUES
 (1, 'Purchase', '2026-03-01', 1, 1, 'PR', 'B1', 'S1', 'M', 12, 0, 2.5, 3, 2.5, 4, 1),
 (2, 'Sales', '2026-08-01', 1, NULL, NULL, NULL, 'S1', 'M', 0, 2, 2.5, 3, 2.5, 4, 1),
 (3, 'Sales', '2026-04-01', 2, 2, 'MNF', 'B2', 'S2', 'M', 0, 5, 1, 2, 1, 3, 1),
 (4, 'Purchase', '2026-05-01', 3, 3, 'WS', 'B3', 'S3', 'M', 4, 0, 1.5, 2, 1.5, 3, 1),
 (5, 'Sales', '2026-06-01', 3, 3, 'WS', 'B3', 'S3', 'M', 0, 4, 1.5, 2, 1.5, 3, 1);

-- Cash (Dr) ends at +700 and Supplier (Cr) at -700.
INSERT INTO [tblLedger] VALUES (1, 'OPENING BALANCE', NULL), (2, 'Cash', 'Dr'), (3, 'Supplier', 'Cr');
INSERT INTO [tblAccounts] ([AccountID], [TrDate], [DrLID], [DrCr], [CrLID], [AmountD], [AmountC], [VchId]) VALUES
 (1, '2026-02-01', 2, 'Dr', 3, 1000, 0, 1), (2, '2026-02-01', 3, 'Cr', 2, 0, 1000, 1),
 (3, '2026-03-01', 3, 'Dr', 2, 400, 0, 2), (4, '2026-03-01', 2, 'Cr', 3, 0, 400, 2),
 (5, '2026-08-15', 2, 'Dr', 3, 100, 0, 3), (6, '2026-08-15', 3, 'Cr', 2, 0, 100, 3);

-- One transaction of each kind before 1 July 2026 and one after.
INSERT INTO [tblSales] VALUES (1, '2026-03-01'), (2, '2026-08-01');
INSERT INTO [tblSalesDetails] VALUES (1), (2);
INSERT INTO [tblPurchase] VALUES (1, '2026-03-01'), (2, '2026-08-01');
INSERT INTO [tblPurchaseDetails] VALUES (1), (2);
INSERT INTO [tblStockJournal] VALUES (1, '2026-03-01'), (2, '2026-08-01');
INSERT INTO [tblStockJournalDetails] VALUES (1), (2);
INSERT INTO [tblAccountsVoucher] VALUES (1, '2026-03-01'), (2, '2026-08-01');
INSERT INTO [tblAccountsVoucherDetails] VALUES (1), (2);
INSERT INTO [tblJournal] VALUES (1, '2026-03-01'), (2, '2026-08-01');
INSERT INTO [tblJournalDetails] VALUES (1), (2);
