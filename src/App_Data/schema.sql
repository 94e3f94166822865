-- iFileManager database schema and seed data (T-SQL, SQL Server).
-- The SQL Server stand-in (stubs/SqlServer) runs this file into a new database.

CREATE TABLE tblFMRoots (
    RootID INT IDENTITY(1,1) PRIMARY KEY,
    RootName NVARCHAR(100) NOT NULL,
    RootPath NVARCHAR(260) NOT NULL,
    DispOrder INT NOT NULL DEFAULT 0,
    RootType INT NOT NULL DEFAULT 0
);

-- ParentDir: '\A\B' -> '\A', '\A' -> '', '' (the root) -> NULL
CREATE TABLE tblFMDirectoriesPermission (
    RootID INT NOT NULL,
    DirectoryPath NVARCHAR(400) NOT NULL,
    Permission INT NOT NULL,
    Target NVARCHAR(4000) NULL,
    BatchID INT NULL DEFAULT 0,
    ParentDir AS (CASE WHEN CHARINDEX('\', DirectoryPath) = 0 THEN NULL
        ELSE LEFT(DirectoryPath, LEN(DirectoryPath) - CHARINDEX('\', REVERSE(DirectoryPath))) END),
    CONSTRAINT UQ_tblFMDirectoriesPermission UNIQUE (RootID, DirectoryPath, Permission)
);

CREATE TABLE tblFMDirs (
    DirID INT IDENTITY(1,1) PRIMARY KEY,
    RootID INT NOT NULL,
    DirectoryPath NVARCHAR(400) NOT NULL,
    ParentDirID INT NULL
);

-- FMGroupIDOrLoginID: a LoginID when IsLoginID = 1, else an FM group (-1 = everyone)
CREATE TABLE tblFMDirPermissions (
    DirID INT NOT NULL,
    FMGroupIDOrLoginID INT NOT NULL,
    IsLoginID BIT NOT NULL,
    Permission INT NOT NULL,
    FromAD BIT NOT NULL DEFAULT 0,
    DoingADResync BIT NULL DEFAULT 0,
    CONSTRAINT PK_tblFMDirPermissions PRIMARY KEY (DirID, FMGroupIDOrLoginID, IsLoginID, Permission)
);

CREATE TABLE tblFMGroupPersons (
    FMGroupID INT NOT NULL,
    LoginID INT NOT NULL,
    CONSTRAINT PK_tblFMGroupPersons PRIMARY KEY (FMGroupID, LoginID)
);

CREATE TABLE tblFMLookup (
    LookupCat NVARCHAR(50) NOT NULL,
    LookupKey NVARCHAR(100) NOT NULL,
    Description NVARCHAR(4000) NULL,
    DispOrder INT NULL DEFAULT 0,
    CONSTRAINT UQ_tblFMLookup UNIQUE (LookupCat, LookupKey)
);

CREATE TABLE tblFMAccessLog (
    LogID INT IDENTITY(1,1) PRIMARY KEY,
    [DateTime] DATETIME NOT NULL DEFAULT GETDATE(),
    LoginID INT NOT NULL,
    RootID INT NULL,
    DirPath NVARCHAR(400) NULL,
    FileName NVARCHAR(260) NULL,
    Action NVARCHAR(10) NULL,
    Details NVARCHAR(MAX) NULL
);

CREATE TABLE tblFMTempFileSharing (
    GUID NVARCHAR(50) NOT NULL PRIMARY KEY,
    RootID INT NOT NULL,
    DirectoryPath NVARCHAR(400) NULL,
    FileName NVARCHAR(260) NOT NULL,
    ValidToDate DATETIME NOT NULL,
    NoOfDownloads INT NULL DEFAULT 0
);

CREATE TABLE tblMainLogs (
    LogID INT IDENTITY(1,1) PRIMARY KEY,
    LogDate DATETIME NOT NULL DEFAULT GETDATE(),
    LogBy INT NULL,
    LogModuleCategory NVARCHAR(50) NULL,
    Details NVARCHAR(MAX) NULL,
    NotifySeverityLvl INT NULL
);

CREATE TABLE tblSecLogins (
    LoginID INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(100) NOT NULL,
    DispName NVARCHAR(200) NULL
);

CREATE TABLE tblSecGroups (
    SecGroupID INT NOT NULL PRIMARY KEY,
    SecGroupName NVARCHAR(100) NOT NULL
);

CREATE TABLE tblSecGroupPersons (
    SecGroupID INT NOT NULL,
    LoginID INT NOT NULL,
    CONSTRAINT PK_tblSecGroupPersons PRIMARY KEY (SecGroupID, LoginID)
);

CREATE TABLE tblCtcPersons (
    PersonID INT NOT NULL PRIMARY KEY,
    LoginID INT NULL,
    Title NVARCHAR(50) NULL,
    FirstName NVARCHAR(100) NULL,
    MiddleName NVARCHAR(100) NULL,
    LastName NVARCHAR(100) NULL,
    Suffix NVARCHAR(50) NULL,
    DisplayName NVARCHAR(200) NULL,
    OtherName NVARCHAR(200) NULL,
    EntityKey NVARCHAR(100) NULL,
    EntityKeyType NVARCHAR(50) NULL,
    Remarks NVARCHAR(MAX) NULL,
    Sex NVARCHAR(10) NULL,
    BirthdayDD INT NULL,
    BirthdayMM INT NULL,
    BirthdayYY INT NULL,
    ModifiedBy INT NULL,
    ModifiedDate DATETIME NULL
);

CREATE TABLE tblCtcRoles (
    RoleID INT IDENTITY(1,1) PRIMARY KEY,
    PersonID INT NOT NULL,
    InfoID INT NULL,
    OrgType NVARCHAR(100) NULL,
    Organisation NVARCHAR(200) NULL,
    Designation NVARCHAR(200) NULL,
    Department NVARCHAR(200) NULL,
    Address NVARCHAR(1000) NULL,
    AddrP1 NVARCHAR(200) NULL,
    AddrP2 NVARCHAR(200) NULL,
    AddrP3 NVARCHAR(200) NULL,
    AddrP4 NVARCHAR(200) NULL,
    AddrP5 NVARCHAR(200) NULL,
    City NVARCHAR(100) NULL,
    State NVARCHAR(100) NULL,
    Country NVARCHAR(100) NULL,
    PostalCode NVARCHAR(20) NULL,
    Tel1 NVARCHAR(50) NULL,
    Tel2 NVARCHAR(50) NULL,
    Fax NVARCHAR(50) NULL,
    Mobile NVARCHAR(50) NULL,
    Email1 NVARCHAR(200) NULL,
    Email2 NVARCHAR(200) NULL,
    Website1 NVARCHAR(200) NULL,
    Website2 NVARCHAR(200) NULL,
    ModifiedBy INT NULL,
    ModifiedDate DATETIME NULL
);
GO

CREATE VIEW vwCtcProles AS
    SELECT LoginID, DisplayName FROM tblCtcPersons WHERE LoginID IS NOT NULL;
GO

-- Settings the code reads (FMSettings only updates them)
INSERT INTO tblFMLookup (LookupCat, LookupKey, Description, DispOrder) VALUES
    (N'AppSettings', N'TempDir', N'/tmp/ifm/temp', 0),
    (N'AppSettings', N'LinkedServerID', N'FMINDEX', 0),
    (N'AppSettings', N'PanelLabelText', N'File Manager', 0),
    (N'AppSettings', N'Admin', N'{FMAdmins};', 0),
    (N'AppSettings', N'UseFileSystemACL', N'0', 0);

-- File types: LookupKey is the lower-case extension with its dot; Description is 'Text|icon'
INSERT INTO tblFMLookup (LookupCat, LookupKey, Description, DispOrder) VALUES
    (N'FileType', N'default', N'File|default.gif', 0),
    (N'FileType', N'folder', N'File Folder|folder.gif', 0),
    (N'FileType', N'root', N'Root Folder|root.gif', 0),
    (N'FileType', N'.txt', N'Text Document|txt.gif', 0),
    (N'FileType', N'.pdf', N'PDF Document|pdf.gif', 0),
    (N'FileType', N'.doc', N'Word Document|doc.gif', 0),
    (N'FileType', N'.xls', N'Excel Worksheet|xls.gif', 0),
    (N'FileType', N'.jpg', N'JPEG Image|jpg.gif', 0),
    (N'FileType', N'.zip', N'Compressed Folder|zip.gif', 0);

-- Logins and groups
SET IDENTITY_INSERT tblSecLogins ON;
INSERT INTO tblSecLogins (LoginID, UserName, DispName) VALUES
    (1, N'admin', N'Administrator'),
    (2, N'jdoe', N'John Doe'),
    (3, N'guest', N'Guest User');
SET IDENTITY_INSERT tblSecLogins OFF;

INSERT INTO tblSecGroups (SecGroupID, SecGroupName) VALUES (3, N'FMAdmins'), (4, N'Staff');
INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (3, 1), (4, 2);

INSERT INTO tblCtcPersons (PersonID, LoginID, DisplayName, ModifiedBy, ModifiedDate) VALUES
    (1, 1, N'Administrator', 1, GETDATE()),
    (2, 2, N'John Doe', 1, GETDATE()),
    (3, 3, N'Guest User', 1, GETDATE());
INSERT INTO tblCtcRoles (PersonID, InfoID, ModifiedBy, ModifiedDate) VALUES
    (1, 0, 1, GETDATE()),
    (2, 0, 1, GETDATE()),
    (3, 0, 1, GETDATE());
