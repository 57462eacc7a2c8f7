-- MIRENOCloudDB on the PAYLINQEXPRESS instance: the clients that the setup offers (tblClientInfo, read and
-- marked installed by frmInstallMain) and the setup's install log (tblInstallLog, Program.WriteInstallDBLog).
CREATE DATABASE MIRENOCloudDB
GO
USE MIRENOCloudDB
GO
CREATE TABLE tblClientInfo (
    client_no NVARCHAR(20) NOT NULL PRIMARY KEY,
    client_name NVARCHAR(100) NOT NULL,
    installed BIT NOT NULL DEFAULT 0
)
GO
CREATE TABLE tblInstallLog (
    log_id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    log_date DATETIME NOT NULL,
    machine_name NVARCHAR(64) NULL,
    client_no NVARCHAR(20) NULL,
    install_folder NVARCHAR(260) NULL,
    log_msg NVARCHAR(400) NULL,
    log_detail NVARCHAR(MAX) NULL
)
GO
