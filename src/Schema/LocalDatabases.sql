-- The local SQL Server databases as SyncDM uses them: DeliveryMaster (every office) and CopyMaster (the center).
-- Only the tables and columns the program names. Run as a whole; GO separates the batches.
USE DeliveryMaster
GO
IF OBJECT_ID('LogUpdate') IS NOT NULL DROP TABLE LogUpdate
CREATE TABLE LogUpdate (NN int IDENTITY(1,1) PRIMARY KEY, TableID int NOT NULL, KeyValue int NOT NULL,
  OperationID tinyint NOT NULL, ModifDate datetime NOT NULL DEFAULT (getdate()))
IF OBJECT_ID('CallDeliveries') IS NOT NULL DROP TABLE CallDeliveries
CREATE TABLE CallDeliveries (ID int IDENTITY(1,1) PRIMARY KEY, ClientID int NULL, CallTime datetime NULL,
  StartTime datetime NULL, ReceiveTime datetime NULL, BackTime datetime NULL, ValidTill datetime NULL,
  Receiver nvarchar(100) NULL, Requirements nvarchar(255) NULL, Problems nvarchar(255) NULL, State int NULL,
  Address nvarchar(255) NOT NULL DEFAULT (''), Quantity nvarchar(50) NOT NULL DEFAULT (''), OrderID int NULL,
  Comments nvarchar(255) NOT NULL DEFAULT (''), SortOrder int NOT NULL DEFAULT (0), WayBillID int NULL,
  IsReceiverModified bit NOT NULL DEFAULT (0), UniqueID int NULL, ToBranch int NULL, SrcUniqueID int NULL)
IF OBJECT_ID('Orders') IS NOT NULL DROP TABLE Orders
CREATE TABLE Orders (ID int IDENTITY(1,1) PRIMARY KEY, CustomerID int NULL, ArchitectID int NULL,
  Sent datetime NOT NULL, ProjectID int NOT NULL DEFAULT (0), IsBindedToCustomer bit NOT NULL DEFAULT (0),
  AlternateID nvarchar(50) NULL, IsPrinted bit NOT NULL DEFAULT (0), BranchID int NOT NULL,
  IsResent bit NOT NULL DEFAULT (0), ShowAlways bit NOT NULL DEFAULT (0))
IF OBJECT_ID('OrderDatas') IS NOT NULL DROP TABLE OrderDatas
CREATE TABLE OrderDatas (ID int NOT NULL PRIMARY KEY, Address nvarchar(255) NOT NULL, Owner nvarchar(100) NOT NULL,
  Telephone nvarchar(50) NOT NULL, Client nvarchar(100) NOT NULL, Project nvarchar(255) NOT NULL, Email nvarchar(100) NOT NULL,
  Payment nvarchar(100) NOT NULL, PaymentAddr nvarchar(255) NOT NULL, PaymentPhone nvarchar(50) NOT NULL, RequestType nvarchar(50) NOT NULL DEFAULT (''))
IF OBJECT_ID('WayBills') IS NOT NULL DROP TABLE WayBills
CREATE TABLE WayBills (ID int IDENTITY(1,1) PRIMARY KEY, CourierID int NULL, CreateDate datetime NULL,
  Complete bit NOT NULL DEFAULT (0), BranchID int NOT NULL, UniqueID int NULL, CourierName nvarchar(100) NULL)
IF OBJECT_ID('Couriers') IS NOT NULL DROP TABLE Couriers
CREATE TABLE Couriers (ID int IDENTITY(1,1) PRIMARY KEY, CourierName nvarchar(100) NULL)
IF OBJECT_ID('Clients') IS NOT NULL DROP TABLE Clients
CREATE TABLE Clients (ID int IDENTITY(1,1) PRIMARY KEY, ClientName nvarchar(100) NOT NULL, ClientTypeID int NOT NULL,
  ContactPerson nvarchar(100) NOT NULL, Mobile nvarchar(50) NOT NULL, Telephone nvarchar(50) NOT NULL, City nvarchar(100) NOT NULL,
  Street nvarchar(100) NOT NULL, IndexCode nvarchar(20) NOT NULL, Fax nvarchar(50) NOT NULL, Email nvarchar(100) NOT NULL,
  Locked bit NOT NULL DEFAULT (0), Comments nvarchar(max) NULL, ClientNum int NOT NULL, ModifDate datetime NULL,
  IsVisible bit NOT NULL DEFAULT (1), NeedSigning bit NOT NULL DEFAULT (0), UpdateDate datetime NOT NULL DEFAULT (getdate()))
IF OBJECT_ID('GlobalSettings') IS NOT NULL DROP TABLE GlobalSettings
CREATE TABLE GlobalSettings (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(100) NOT NULL, Value nvarchar(255) NULL,
  Modified datetime NULL)
IF OBJECT_ID('ProjectsCM') IS NOT NULL DROP TABLE ProjectsCM
CREATE TABLE ProjectsCM (NN int IDENTITY(1,1) PRIMARY KEY, ProjectID int NOT NULL, ProjectName nvarchar(255) NOT NULL,
  ClientID int NOT NULL, LastDate datetime NOT NULL, UpdateDate datetime NOT NULL DEFAULT (getdate()))
IF OBJECT_ID('ClientsCM') IS NOT NULL DROP TABLE ClientsCM
CREATE TABLE ClientsCM (ClientID int NOT NULL PRIMARY KEY, ClientNum int NOT NULL, IdentityNumber int NOT NULL,
  IdentityNumberAdd int NOT NULL, LastDate datetime NOT NULL, UpdateDate datetime NOT NULL DEFAULT (getdate()))
IF OBJECT_ID('ContactsCM') IS NOT NULL DROP TABLE ContactsCM
CREATE TABLE ContactsCM (ContactID int NOT NULL PRIMARY KEY, ClientID int NOT NULL, ContactName nvarchar(100) NOT NULL,
  Telephone nvarchar(50) NOT NULL, Mobile nvarchar(50) NOT NULL, EMail nvarchar(100) NOT NULL, State int NOT NULL DEFAULT (1),
  LastDate datetime NOT NULL DEFAULT (getdate()), UpdateDate datetime NOT NULL DEFAULT (getdate()))
IF OBJECT_ID('ConsultantsArch') IS NOT NULL DROP TABLE ConsultantsArch
CREATE TABLE ConsultantsArch (ConsultantID int IDENTITY(1,1) PRIMARY KEY, ProjectID int NOT NULL, ClientID int NOT NULL,
  ArchitectID int NOT NULL, ContactID int NOT NULL, ContactName nvarchar(100) NOT NULL, Telephone nvarchar(50) NOT NULL,
  EMail nvarchar(100) NOT NULL, LastDate datetime NOT NULL, UpdateDate datetime NOT NULL DEFAULT (getdate()))
GO
-- Each change to these five tables is logged in LogUpdate (TableID as ModuleMain.TablesDM; OperationID 1 insert,
-- 2 delete, 3 update): SyncDM reads the log to send the office's changes and to know what it took down.
CREATE TRIGGER UpdateCallDeliveries ON CallDeliveries AFTER INSERT, UPDATE, DELETE AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 1, ID, 1, getdate() FROM inserted WHERE ID NOT IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 1, ID, 3, getdate() FROM inserted WHERE ID IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 1, ID, 2, getdate() FROM deleted WHERE ID NOT IN (SELECT ID FROM inserted)
END
GO
CREATE TRIGGER UpdateClients ON Clients AFTER INSERT, UPDATE, DELETE AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 2, ID, 1, getdate() FROM inserted WHERE ID NOT IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 2, ID, 3, getdate() FROM inserted WHERE ID IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 2, ID, 2, getdate() FROM deleted WHERE ID NOT IN (SELECT ID FROM inserted)
END
GO
CREATE TRIGGER UpdateOrderDatas ON OrderDatas AFTER INSERT, UPDATE, DELETE AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 3, ID, 1, getdate() FROM inserted WHERE ID NOT IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 3, ID, 3, getdate() FROM inserted WHERE ID IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 3, ID, 2, getdate() FROM deleted WHERE ID NOT IN (SELECT ID FROM inserted)
END
GO
CREATE TRIGGER UpdateOrders ON Orders AFTER INSERT, UPDATE, DELETE AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 4, ID, 1, getdate() FROM inserted WHERE ID NOT IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 4, ID, 3, getdate() FROM inserted WHERE ID IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 4, ID, 2, getdate() FROM deleted WHERE ID NOT IN (SELECT ID FROM inserted)
END
GO
CREATE TRIGGER UpdateWayBills ON WayBills AFTER INSERT, UPDATE, DELETE AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 5, ID, 1, getdate() FROM inserted WHERE ID NOT IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 5, ID, 3, getdate() FROM inserted WHERE ID IN (SELECT ID FROM deleted)
  INSERT INTO LogUpdate (TableID, KeyValue, OperationID, ModifDate) SELECT 5, ID, 2, getdate() FROM deleted WHERE ID NOT IN (SELECT ID FROM inserted)
END
GO
USE CopyMaster
GO
IF OBJECT_ID('Clients') IS NOT NULL DROP TABLE Clients
CREATE TABLE Clients (ClientID int IDENTITY(1,1) PRIMARY KEY, ClientNum int NOT NULL, ClientName nvarchar(100) NOT NULL,
  ClientType int NOT NULL DEFAULT (1), Boss nvarchar(100) NOT NULL, Telephone nvarchar(50) NOT NULL, City nvarchar(100) NOT NULL,
  Street nvarchar(100) NOT NULL, IndexCode nvarchar(20) NOT NULL, Fax nvarchar(50) NOT NULL, Email nvarchar(100) NOT NULL,
  Status bit NOT NULL DEFAULT (0), CommentsStatus nvarchar(max) NULL, ModifDate datetime NULL,
  IsConfirmDelivery bit NOT NULL DEFAULT (0), IdentityNumber int NOT NULL, IdentityNumberAdd int NOT NULL, StartDate datetime NOT NULL)
IF OBJECT_ID('ClientsDM') IS NOT NULL DROP TABLE ClientsDM
CREATE TABLE ClientsDM (ID int NOT NULL PRIMARY KEY, ClientID int NULL, UpdateDate datetime NULL)
IF OBJECT_ID('Orders') IS NOT NULL DROP TABLE Orders
CREATE TABLE Orders (OrderNum int NOT NULL PRIMARY KEY, ProjectID int NOT NULL, ClientID int NOT NULL, ConsultantID int NULL,
  OrderDate datetime NULL)
IF OBJECT_ID('Projects') IS NOT NULL DROP TABLE Projects
CREATE TABLE Projects (ProjectID int NOT NULL PRIMARY KEY, ProjectName nvarchar(255) NULL)
IF OBJECT_ID('Contacts') IS NOT NULL DROP TABLE Contacts
CREATE TABLE Contacts (ContactID int NOT NULL PRIMARY KEY, ClientID int NOT NULL, ContactName nvarchar(100) NOT NULL,
  Telephone nvarchar(50) NOT NULL, Mobile nvarchar(50) NOT NULL, EMail nvarchar(100) NOT NULL)
IF OBJECT_ID('TblBlanks') IS NOT NULL DROP TABLE TblBlanks
CREATE TABLE TblBlanks (ID int NOT NULL PRIMARY KEY, ArchitectID int NULL, Client nvarchar(100) NOT NULL,
  Telephone nvarchar(50) NOT NULL, Email nvarchar(100) NOT NULL)
GO
USE DeliveryMaster
