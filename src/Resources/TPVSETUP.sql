-- The setup database's table: one row a company.
CREATE TABLE [tblCompany] ([CompanyCode] NVARCHAR(50), [CompanyName] NVARCHAR(100), [Lock] BIT, [Active] BIT, [ClientID] NVARCHAR(50))
GO
