-- The web MySQL database as SyncDM uses it: the tables and columns the code names on the MySQL
-- side, with UpdateDate set by MySQL on each insert and update.

CREATE TABLE IF NOT EXISTS Param (
  ParamName varchar(100) NOT NULL PRIMARY KEY,
  ParamValue varchar(1000) NULL,
  Comment varchar(255) NULL,
  ModifDate datetime NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS TblBranches (
  Id int NOT NULL PRIMARY KEY,
  IsCentral tinyint NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS LogUpdate (
  NN int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ID int NULL,
  TableID int NOT NULL,
  KeyValue int NOT NULL,
  OperationID tinyint NOT NULL,
  ModifDate datetime NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Clients (
  ID int NOT NULL PRIMARY KEY,
  ClientName varchar(255) NOT NULL,
  ClientTypeID int NOT NULL,
  ContactPerson varchar(255) NOT NULL,
  Mobile varchar(50) NOT NULL,
  Telephone varchar(50) NOT NULL,
  City varchar(100) NOT NULL,
  Street varchar(255) NOT NULL,
  IndexCode varchar(20) NOT NULL,
  Fax varchar(50) NOT NULL,
  Email varchar(255) NOT NULL,
  Locked tinyint(1) NOT NULL DEFAULT 0,
  Comments text NULL,
  ClientNum int NOT NULL,
  ModifDate datetime NULL,
  IsVisible tinyint(1) NOT NULL DEFAULT 1,
  NeedSigning tinyint(1) NOT NULL DEFAULT 0,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS Orders (
  ID int NOT NULL PRIMARY KEY,
  CustomerID int NULL,
  ArchitectID int NULL,
  Sent datetime NOT NULL,
  ProjectID int NOT NULL,
  IsBindedToCustomer tinyint(1) NOT NULL DEFAULT 0,
  AlternateID varchar(50) NULL,
  IsPrinted tinyint(1) NOT NULL DEFAULT 0,
  BranchID int NOT NULL,
  ModifDate datetime NULL,
  IsResent tinyint(1) NOT NULL DEFAULT 0,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS OrderDatas (
  ID int NOT NULL PRIMARY KEY,
  Address varchar(255) NOT NULL,
  Owner varchar(255) NOT NULL,
  Telephone varchar(50) NOT NULL,
  Client varchar(255) NOT NULL,
  Project varchar(255) NOT NULL,
  Email varchar(255) NOT NULL,
  Payment varchar(255) NOT NULL,
  PaymentAddr varchar(255) NOT NULL,
  PaymentPhone varchar(50) NOT NULL,
  ModifDate datetime NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS CallDeliveries (
  ID int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ClientID int NULL,
  CallTime datetime NULL,
  StartTime datetime NULL,
  ReceiveTime datetime NULL,
  BackTime datetime NULL,
  ValidTill datetime NULL,
  Receiver varchar(255) NULL,
  Requirements varchar(1000) NULL,
  Problems varchar(1000) NULL,
  State int NULL,
  Address varchar(255) NULL,
  Quantity varchar(50) NULL,
  OrderID int NULL,
  Comments varchar(1000) NULL,
  SortOrder int NOT NULL,
  WayBillID int NULL,
  IsReceiverModified tinyint(1) NOT NULL DEFAULT 0,
  UniqueID int NULL,
  ModifDate datetime NULL,
  ToBranch int NULL,
  SrcUniqueID int NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS WayBills (
  UniqueID int NOT NULL PRIMARY KEY,
  CourierID int NULL,
  CreateDate datetime NULL,
  Complete tinyint(1) NOT NULL DEFAULT 0,
  BranchID int NOT NULL,
  CourierName varchar(255) NULL,
  ModifDate datetime NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS TblBlanks (
  Id int NOT NULL PRIMARY KEY,
  BranchId int NOT NULL,
  Address varchar(255) NOT NULL,
  Owner varchar(255) NOT NULL,
  Telephone varchar(50) NOT NULL,
  Client varchar(255) NOT NULL,
  Project varchar(255) NOT NULL,
  Email varchar(255) NOT NULL,
  Payment varchar(255) NOT NULL,
  PaymentAddr varchar(255) NOT NULL,
  PaymentPhone varchar(50) NOT NULL,
  RequestType varchar(50) NOT NULL,
  Sent datetime NOT NULL,
  AlternateID varchar(50) NOT NULL,
  IsAlternate tinyint(1) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS ClientsCM (
  ClientID int NOT NULL PRIMARY KEY,
  ClientNum int NOT NULL,
  IdentityNumber bigint NOT NULL,
  IdentityNumberAdd int NOT NULL,
  LastDate datetime NOT NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS ContactsCM (
  ContactID int NOT NULL PRIMARY KEY,
  ClientID int NOT NULL,
  ContactName varchar(255) NOT NULL,
  Telephone varchar(50) NOT NULL,
  Mobile varchar(50) NOT NULL,
  EMail varchar(255) NOT NULL,
  LastDate datetime NOT NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS ConsultantsArch (
  ConsultantID int NOT NULL PRIMARY KEY,
  ProjectID int NOT NULL,
  ClientID int NOT NULL,
  ArchitectID int NOT NULL,
  ContactID int NOT NULL,
  ContactName varchar(255) NOT NULL,
  Telephone varchar(50) NOT NULL,
  EMail varchar(255) NOT NULL,
  LastDate datetime NOT NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS ProjectsCM (
  NN int NOT NULL PRIMARY KEY,
  ProjectID int NOT NULL,
  ProjectName varchar(255) NOT NULL,
  ClientID int NOT NULL,
  LastDate datetime NOT NULL,
  UpdateDate timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP
) DEFAULT CHARSET=utf8mb4;
