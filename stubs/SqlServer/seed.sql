-- Seed of the SQL Server stand-in: two databases with a few tables.
CREATE DATABASE Sales
GO
USE Sales
GO
CREATE TABLE [dbo].[Customers] (
   [CustomerId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
   [Name] nvarchar(50) NOT NULL,
   [Email] varchar(100) NULL,
   [Created] datetime NOT NULL CONSTRAINT [DF_Customers_Created] DEFAULT GETDATE(),
   [Notes] text NULL
)
GO
CREATE TABLE [dbo].[Orders] (
   [OrderId] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
   [CustomerId] int NOT NULL,
   [Amount] decimal(10,2) NOT NULL,
   [Code] char(4) NULL
)
GO
CREATE DATABASE Inventory
GO
USE Inventory
GO
CREATE TABLE [dbo].[Products] (
   [ProductId] int NOT NULL PRIMARY KEY,
   [Title] nvarchar(100) NOT NULL,
   [Price] money NULL
)
GO
