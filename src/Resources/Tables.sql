-- The company tables, laid out in a new company database by mdlMain.UpdateDB.
CREATE TABLE [tblUserGroup] ([UserGroupId] INT)
GO
CREATE TABLE [tblUser] ([UserId] INT)
GO
CREATE TABLE [tblAccountGroup] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblCategories] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblItemMaster] ([ItemID] INT)
GO
CREATE TABLE [tblPriceList] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblPriceListDetail] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblBatch] ([BatchId] INT, [ItemID] INT, [BatchType] NVARCHAR(10), [BatchCode] NVARCHAR(50))
GO
CREATE TABLE [tblStockHistory] ([StockHisId] INT, [VchType] NVARCHAR(50), [ParentVoucher] NVARCHAR(50), [VchDate] DATETIME, [RefId] INT, [ItemID] INT, [BatchId] INT, [BatchType] NVARCHAR(10), [BatchCode] NVARCHAR(50), [SerialNo] NVARCHAR(50), [QtyIN] FLOAT DEFAULT 0, [QtyOut] FLOAT DEFAULT 0, [FreeQtyIN] FLOAT DEFAULT 0, [FreeQtyOut] FLOAT DEFAULT 0, [PRate] FLOAT, [SRate] FLOAT, [CRate] FLOAT, [MRP] FLOAT, [ExpDate] DATETIME, [Size] NVARCHAR(20), [CostCenterId] INT, [VchTypeID] INT, [PValue] FLOAT)
GO
CREATE TABLE [tblEmployeeMaster] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblLedger] ([LedgerID] INT, [LedgerName] NVARCHAR(100), [Type] NVARCHAR(10))
GO
CREATE TABLE [tblAccounts] ([AccountID] INT, [VchNo] NVARCHAR(50), [TrType] NVARCHAR(50), [ParentVoucher] NVARCHAR(50), [TrDate] DATETIME, [DrLID] INT, [DrCr] NVARCHAR(2), [CrLID] INT, [Particulars] NVARCHAR(200), [AmountD] FLOAT DEFAULT 0, [AmountC] FLOAT DEFAULT 0, [VchId] INT, [Set] INT, [SalesManID] INT, [Narration] NVARCHAR(200), [CostCenterId] INT)
GO
CREATE TABLE [tblMnf] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblCostCenter] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblArea] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblSize] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblVchType] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblUnit] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblSettings] ([BarCode] BIT, [GSize] BIT, [GSerialNo] BIT)
GO
CREATE TABLE [tblUserPermissions] ([Name] NVARCHAR(100))
GO
CREATE TABLE [tblCompanyMaster] ([CompanyCode] NVARCHAR(50), [FyStartDate] DATETIME, [FyEndDate] DATETIME, [EOFCompanyCode] NVARCHAR(50), [EOFCompany] BIT)
GO
CREATE TABLE [tblSales] ([InvId] INT, [InvDate] DATETIME)
GO
CREATE TABLE [tblSalesDetails] ([InvId] INT)
GO
CREATE TABLE [tblPurchase] ([VchId] INT, [VchDate] DATETIME)
GO
CREATE TABLE [tblPurchaseDetails] ([VchId] INT)
GO
CREATE TABLE [tblStockJournal] ([VchId] INT, [VchDate] DATETIME)
GO
CREATE TABLE [tblStockJournalDetails] ([VchId] INT)
GO
CREATE TABLE [tblAccountsVoucher] ([VchId] INT, [VchDate] DATETIME)
GO
CREATE TABLE [tblAccountsVoucherDetails] ([VchId] INT)
GO
CREATE TABLE [tblJournal] ([VchId] INT, [VchDate] DATETIME)
GO
CREATE TABLE [tblJournalDetails] ([VchId] INT)
GO
