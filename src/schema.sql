-- Travel_System_Centralized: the tables that the UserLanguage pages read and write (SQL Server)

CREATE TABLE [dbo].[Company] (
    [CompanyID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name_Unused] NVARCHAR(100) NULL
);

-- UserLevel -1 is the administrator, who may do everything
CREATE TABLE [dbo].[Users] (
    [UserID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyID] INT NULL REFERENCES [dbo].[Company] ([CompanyID]),
    [FullName] NVARCHAR(100) NULL,
    [UserName] NVARCHAR(50) NOT NULL UNIQUE,
    [Password] NVARCHAR(50) NOT NULL,
    [UserLevel] INT NOT NULL DEFAULT 0
);

-- Permission: bit 1 allows adding rows to the table
CREATE TABLE [dbo].[UserLevelPermissions] (
    [UserLevelID] INT NOT NULL,
    [TableName] NVARCHAR(128) NOT NULL,
    [Permission] INT NOT NULL,
    PRIMARY KEY ([UserLevelID], [TableName])
);

CREATE TABLE [dbo].[UserLanguage] (
    [UserLanguageID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyID] INT NOT NULL REFERENCES [dbo].[Company] ([CompanyID]),
    [LanguageCode] NVARCHAR(10) NULL,
    [UserID] INT NOT NULL REFERENCES [dbo].[Users] ([UserID]),
    [UserID_Add] INT NULL,
    [Date_Add] DATETIME NULL,
    [UserID_Edit] INT NULL,
    [Date_Edit] DATETIME NULL
);

INSERT INTO [dbo].[Users] ([FullName], [UserName], [Password], [UserLevel]) VALUES ('Administrator', 'admin', 'admin', -1);
