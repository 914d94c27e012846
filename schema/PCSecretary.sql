-- PCSecretary database: the users (one account database pcsec<UserID> each) and the admin
-- password hash and hint. Parameters is the table MSSQLEngine creates when it is absent
-- (001_My/src/MSSQLEngine.vb). Plain T-SQL for SQL Server and for the stand-ins (stubs/SqlCore).
CREATE TABLE [dbo].[UserTable] (
    [UserID] bigint NOT NULL,
    [Email] nvarchar(255) NOT NULL,
    [FirstName] nvarchar(50) NULL,
    [LastName] nvarchar(50) NULL,
    CONSTRAINT PK_UserTable PRIMARY KEY CLUSTERED ([UserID] ASC)
)
GO
CREATE UNIQUE NONCLUSTERED INDEX IX_UserTable_Email ON [dbo].[UserTable] ([Email] ASC)
GO
CREATE TABLE Parameters
(
idParam int IDENTITY(1,1) NOT NULL,
[Name] varchar(50) NOT NULL,
[Value] varchar(50),
CONSTRAINT PK_Parameters PRIMARY KEY CLUSTERED
(
	 idParam ASC
 )
)
GO
CREATE UNIQUE NONCLUSTERED INDEX IX_Parameters1 ON Parameters
(
[Name] ASC
)
GO
GRANT SELECT, INSERT, UPDATE, DELETE ON [Parameters] TO public
GO
