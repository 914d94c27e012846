-- Account database pcsec<UserID>: magic folders (GlobalID Type 4) linked through Network to
-- topics (Type 3, spelled by Keyword/Keystring) and to files (6, FileTable), web pages
-- (7, WebPage) and folders (20, FolderTable). Plain T-SQL for SQL Server and the stand-ins.
CREATE TABLE [dbo].[GlobalID] (
    [GlobalID] bigint IDENTITY(1,1) NOT NULL,
    [LocalID] bigint NULL,
    [Type] tinyint NOT NULL,
    [LastAccess] datetime NULL,
    CONSTRAINT PK_GlobalID PRIMARY KEY CLUSTERED ([GlobalID] ASC)
)
GO
CREATE NONCLUSTERED INDEX IX_GlobalID_Local ON [dbo].[GlobalID] ([LocalID] ASC, [Type] ASC)
GO
CREATE TABLE [dbo].[Network] (
    [FromGlobalID] bigint NOT NULL,
    [ToGlobalID] bigint NOT NULL,
    CONSTRAINT PK_Network PRIMARY KEY CLUSTERED ([FromGlobalID] ASC, [ToGlobalID] ASC)
)
GO
CREATE NONCLUSTERED INDEX IX_Network_To ON [dbo].[Network] ([ToGlobalID] ASC)
GO
CREATE TABLE [dbo].[FileTable] (
    [LocalID] bigint IDENTITY(1,1) NOT NULL,
    [Path] nvarchar(1000) NOT NULL,
    [Description] nvarchar(1000) NULL,
    [LastAccess] datetime NULL,
    CONSTRAINT PK_FileTable PRIMARY KEY CLUSTERED ([LocalID] ASC)
)
GO
CREATE NONCLUSTERED INDEX IX_FileTable_Path ON [dbo].[FileTable] ([Path] ASC)
GO
CREATE TABLE [dbo].[FolderTable] (
    [LocalID] bigint IDENTITY(1,1) NOT NULL,
    [Path] nvarchar(1000) NOT NULL,
    [Description] nvarchar(1000) NULL,
    [LastAccess] datetime NULL,
    CONSTRAINT PK_FolderTable PRIMARY KEY CLUSTERED ([LocalID] ASC)
)
GO
CREATE NONCLUSTERED INDEX IX_FolderTable_Path ON [dbo].[FolderTable] ([Path] ASC)
GO
CREATE TABLE [dbo].[WebPage] (
    [LocalID] bigint IDENTITY(1,1) NOT NULL,
    [URL] nvarchar(2000) NOT NULL,
    [Title] nvarchar(1000) NULL,
    [LastAccess] datetime NULL,
    CONSTRAINT PK_WebPage PRIMARY KEY CLUSTERED ([LocalID] ASC)
)
GO
CREATE TABLE [dbo].[Keyword] (
    [KeywordID] bigint IDENTITY(1,1) NOT NULL,
    [Keyword] nvarchar(255) NOT NULL,
    CONSTRAINT PK_Keyword PRIMARY KEY CLUSTERED ([KeywordID] ASC)
)
GO
CREATE TABLE [dbo].[Keystring] (
    [GlobalID] bigint NOT NULL,
    [KeywordID] bigint NOT NULL,
    [Seq] int NOT NULL,
    CONSTRAINT PK_Keystring PRIMARY KEY CLUSTERED ([GlobalID] ASC, [Seq] ASC)
)
GO
