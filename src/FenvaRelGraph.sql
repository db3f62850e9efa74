-- RalteVia database on MariaDB (standing in for the SQL Server of the original hosting).
-- Load with: mysql raltevia < src/FenvaRelGraph.sql

CREATE TABLE `Exam` (
  `Id` VARCHAR(255) NOT NULL,
  PRIMARY KEY (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `FailedGraph` (
  `Id` VARCHAR(255) NOT NULL,
  `SuppliedSerial` VARCHAR(255),
  `IsRemote` TINYINT(1) NOT NULL,
  `IPAddress` VARCHAR(255),
  `ComputerName` VARCHAR(255),
  `Graph` VARCHAR(255),
  `DateAdded` DATETIME NOT NULL,
  PRIMARY KEY (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Role` (
  `Id` VARCHAR(255) NOT NULL,
  `Active` TINYINT(1) NOT NULL,
  `RoleString` VARCHAR(255),
  `DateAdded` DATETIME NOT NULL,
  `Addedby` VARCHAR(255),
  PRIMARY KEY (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Serial` (
  `Id` VARCHAR(255) NOT NULL,
  `SerialText` VARCHAR(255),
  `Active` TINYINT(1) NOT NULL,
  `DateAdded` DATETIME NOT NULL,
  `Addedbyusername` VARCHAR(255),
  `Batch` VARCHAR(255),
  `LicenseType` VARCHAR(255),
  PRIMARY KEY (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UsedGraph` (
  `Id` VARCHAR(255) NOT NULL,
  `SerialID` VARCHAR(255),
  `PryActivatorGraph` VARCHAR(255),
  `SecActivatorGraph` VARCHAR(255),
  `PryPhoneNumber` VARCHAR(255),
  `PrySuppliedBuddyNumber` VARCHAR(255),
  `DateofPryActivation` DATETIME NOT NULL,
  `DateofSecondActivation` DATETIME,
  `SecPhoneNumber` VARCHAR(255),
  `SecSuppliedBuddyNumber` VARCHAR(255),
  `Active` TINYINT(1) NOT NULL,
  `PryExaminationName` VARCHAR(255),
  `SecExaminationName` VARCHAR(255),
  `PryComputerName` VARCHAR(255),
  `SecComputerName` VARCHAR(255),
  `IsPryDevice` TINYINT(1) NOT NULL,
  `IsSecDevice` TINYINT(1),
  `PryActivationMode` VARCHAR(255),
  `SecActivationMode` VARCHAR(255),
  PRIMARY KEY (`Id`),
  CONSTRAINT `FK_UsedGraph_Serial` FOREIGN KEY (`SerialID`) REFERENCES `Serial` (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `User` (
  `Id` VARCHAR(255) NOT NULL,
  `Active` TINYINT(1) NOT NULL,
  `Username` VARCHAR(255),
  `password` VARCHAR(255),
  `addedby` VARCHAR(255),
  `dateadded` DATETIME NOT NULL,
  `emailaddress` VARCHAR(255),
  PRIMARY KEY (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UserDetail` (
  `Id` VARCHAR(255) NOT NULL,
  `userid` VARCHAR(255),
  `Firstname` VARCHAR(255),
  `Lastname` VARCHAR(255),
  `LastloginDate` DATETIME,
  `Sex` VARCHAR(255),
  `LastDevicesignup` VARCHAR(255),
  PRIMARY KEY (`Id`),
  CONSTRAINT `FK_UserDetail_User` FOREIGN KEY (`userid`) REFERENCES `User` (`Id`)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UserRole` (
  `Id` VARCHAR(255) NOT NULL,
  `Userid` VARCHAR(255),
  `Roleid` VARCHAR(255),
  `Active` TINYINT(1) NOT NULL,
  PRIMARY KEY (`Id`),
  CONSTRAINT `FK_UserRole_User` FOREIGN KEY (`Userid`) REFERENCES `User` (`Id`),
  CONSTRAINT `FK_UserRole_Role` FOREIGN KEY (`Roleid`) REFERENCES `Role` (`Id`)
) DEFAULT CHARSET=utf8mb4;

-- The four roles of RoleEnum, and the first user holding all four (password: FirstAdmin2026).
INSERT INTO `Role` (`Id`, `Active`, `RoleString`, `DateAdded`, `Addedby`) VALUES
  ('role-greatuser', 1, 'GreatUser', NOW(), 'setup'),
  ('role-admin', 1, 'Admin', NOW(), 'setup'),
  ('role-super', 1, 'Super', NOW(), 'setup'),
  ('role-normaluser', 1, 'NormalUser', NOW(), 'setup');

INSERT INTO `User` (`Id`, `Active`, `Username`, `password`, `addedby`, `dateadded`, `emailaddress`) VALUES
  ('user-firstadmin', 1, 'firstadmin', 'AK90y9/XZ1jL1JtSulnDvEsyKvEGkkJV:83mbf/n38xG9rRiM4BVuvkELRJHC1OWE', 'setup', NOW(), 'firstadmin@localhost');

INSERT INTO `UserDetail` (`Id`, `userid`, `Firstname`, `Lastname`, `Sex`) VALUES
  ('detail-firstadmin', 'user-firstadmin', 'First', 'Admin', 'F');

INSERT INTO `UserRole` (`Id`, `Userid`, `Roleid`, `Active`) VALUES
  ('link-firstadmin-greatuser', 'user-firstadmin', 'role-greatuser', 1),
  ('link-firstadmin-admin', 'user-firstadmin', 'role-admin', 1),
  ('link-firstadmin-super', 'user-firstadmin', 'role-super', 1),
  ('link-firstadmin-normaluser', 'user-firstadmin', 'role-normaluser', 1);
