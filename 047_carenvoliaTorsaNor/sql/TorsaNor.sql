-- TorsaNor (RenvoliaRuntimeConfiguration): the tables it reads and the stored procedures it calls,
-- in PayLinqDB. Run after the service's database script; tables that script already made are kept.

IF OBJECT_ID(N'tblAppInfo') IS NULL
CREATE TABLE tblAppInfo (
    clientId NVARCHAR(50) NULL,
    clientName NVARCHAR(100) NULL,
    configurationLevel TINYINT NULL,
    transactionLevel TINYINT NULL,
    installationId INT NULL,
    installationLocationId NVARCHAR(50) NULL,
    installationNickname NVARCHAR(100) NULL,
    lastConnectDate DATETIME NULL,
    licenseExpirationDate DATETIME NULL,
    hasTerminalChanges BIT NOT NULL DEFAULT 0,
    performMajorUpdate BIT NOT NULL DEFAULT 0
)
GO

IF OBJECT_ID(N'tblTerminal') IS NULL
CREATE TABLE tblTerminal (
    terminal_id NVARCHAR(50) NOT NULL PRIMARY KEY,
    locationId NVARCHAR(50) NULL
)
GO

IF OBJECT_ID(N'tblRegister') IS NULL
CREATE TABLE tblRegister (
    reg_code NVARCHAR(50) NOT NULL PRIMARY KEY,
    loc_id NVARCHAR(50) NULL,
    isActive BIT NULL
)
GO

-- A new installation is in install mode (configurationLevel 1) with no client and no licence date.
IF NOT EXISTS (SELECT * FROM tblAppInfo)
INSERT INTO tblAppInfo (configurationLevel, transactionLevel) VALUES (1, 0)
GO

CREATE PROCEDURE Configuration_GetRuntimeConfiguration
AS
BEGIN
    SELECT TOP 1 configurationLevel, clientId, clientName, installationId, installationLocationId,
        lastConnectDate, installationNickname, performMajorUpdate, transactionLevel
    FROM tblAppInfo
END
GO

CREATE PROCEDURE Configuration_SetConfigurationLevel @configurationLevel INT
AS
BEGIN
    UPDATE tblAppInfo SET configurationLevel = @configurationLevel
END
GO

CREATE PROCEDURE Configuration_SetExpirationDate @expirationDate DATETIME
AS
BEGIN
    UPDATE tblAppInfo SET licenseExpirationDate = @expirationDate
END
GO

CREATE PROCEDURE Configuration_SetInstallationId @installationId INT
AS
BEGIN
    UPDATE tblAppInfo SET installationId = @installationId
END
GO

CREATE PROCEDURE Configuration_SetInstallationLocationId @installationLocationId NVARCHAR(50)
AS
BEGIN
    UPDATE tblAppInfo SET installationLocationId = @installationLocationId
END
GO

CREATE PROCEDURE Configuration_SetLastConnectDate @lastConnectDate DATETIME
AS
BEGIN
    UPDATE tblAppInfo SET lastConnectDate = @lastConnectDate
END
GO

CREATE PROCEDURE Configuration_SetTransactionLevel @transactionLevel INT
AS
BEGIN
    UPDATE tblAppInfo SET transactionLevel = @transactionLevel
END
GO
