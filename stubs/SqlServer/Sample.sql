-- Sample database for the SQL Server stand-in: Shop, with the settings table and what the sample snapshot changes.
CREATE DATABASE [Shop]
GO
USE [Shop]
GO
CREATE TABLE [dbo].[globalconfig] ([SuppressPreUpdateBackup] bit NULL, [PreUpdateBackupFilePath] nvarchar(260) NULL)
GO
CREATE TABLE [dbo].[Customers] ([Id] int NOT NULL, [Name] nvarchar(50) NULL)
GO
INSERT INTO [dbo].[Customers] ([Id], [Name]) VALUES (1, N'Ada')
GO
CREATE VIEW [dbo].[CustomerNames] AS SELECT Name FROM [dbo].[Customers]
GO
