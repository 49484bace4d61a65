-- The stock's and the sale lines' expiry date (fdtmInvalidDate), beside their batch and production date, which
-- the payment's stock check of a sale (and of a picked-up online order) reads.
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('ItemStocks') AND name = 'fdtmInvalidDate') ALTER TABLE ItemStocks ADD fdtmInvalidDate datetime NULL
GO
IF NOT EXISTS (SELECT 1 FROM syscolumns WHERE id = OBJECT_ID('RetailVouchDetail') AND name = 'fdtmInvalidDate') ALTER TABLE RetailVouchDetail ADD fdtmInvalidDate datetime NULL
GO
