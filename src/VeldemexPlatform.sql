-- Stands for the application's own database script: the plainest schema that the setup writes to
-- (the administrator's account and the licence key). Safe to run again on upgrade.
IF OBJECT_ID(N'dbo.Account', N'U') IS NULL
    CREATE TABLE dbo.Account (
        Username nvarchar(256) NOT NULL PRIMARY KEY,
        Email nvarchar(256) NOT NULL,
        PasswordSalt varbinary(16) NULL,
        PasswordHash varbinary(32) NULL,
        IsAdministrator bit NOT NULL
    );

IF OBJECT_ID(N'dbo.Setting', N'U') IS NULL
    CREATE TABLE dbo.Setting (
        Name nvarchar(128) NOT NULL PRIMARY KEY,
        Value nvarchar(max) NULL
    );
