-- System tables of the framework that the plug-in reads and writes.
CREATE TABLE dbo.SAFUser (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(128) NULL,
    Granted int NOT NULL DEFAULT 0,
    IsQVUser int NULL
)
GO
CREATE TABLE dbo.SAFURights (
    ID int IDENTITY(1,1) PRIMARY KEY,
    SYS_FLAGS int NULL,
    Category nvarchar(100) NULL,
    ObjectName nvarchar(255) NULL,
    FieldName nvarchar(255) NULL,
    ObjectID int NULL,
    IDSAFUser int NULL,
    Granted int NULL,
    Denied int NULL,
    Auditing int NULL,
    FActive int NULL,
    FCondition ntext NULL,
    FSQLCondition ntext NULL,
    SAFVersion int NULL
)
GO
CREATE TABLE dbo.SAFOption (
    ID int IDENTITY(1,1) PRIMARY KEY,
    IDSAFUser int NULL,
    Category nvarchar(100) NULL,
    Name nvarchar(255) NULL,
    OptValue nvarchar(max) NULL,
    SAFIndex nvarchar(50) NULL
)
GO
CREATE TABLE dbo.SAFUserOption (
    ID int IDENTITY(1,1) PRIMARY KEY,
    IDSAFUser int NULL,
    Category nvarchar(100) NULL,
    Name nvarchar(255) NULL,
    OptValue nvarchar(max) NULL,
    SAFIndex nvarchar(50) NULL
)
GO
CREATE TABLE dbo.SAFOptionList (
    TableName nvarchar(128) NULL,
    Type nvarchar(50) NULL,
    Category nvarchar(100) NULL,
    Name nvarchar(255) NULL
)
GO
CREATE TABLE dbo.SAFLocks (
    ID int IDENTITY(1,1) PRIMARY KEY,
    RecID int NULL,
    SAFType nvarchar(255) NULL,
    LockType nvarchar(50) NULL,
    IDSAFUser int NULL,
    TS datetime NULL
)
GO
CREATE TABLE dbo.SAFLog (
    TS datetime NULL,
    Action int NULL,
    Description ntext NULL,
    SAFType nvarchar(255) NULL,
    RecID int NULL,
    Name nvarchar(255) NULL,
    DocDate datetime NULL,
    IDSAFUser int NULL
)
GO
CREATE TABLE dbo.SAFLanguage (
    SYSTEM nvarchar(max) NULL,
    ENGLISH nvarchar(max) NULL,
    ESTONIAN nvarchar(max) NULL,
    RUSSIAN nvarchar(max) NULL
)
GO
CREATE TABLE dbo.SAFUTrees (
    ID int IDENTITY(1,1) PRIMARY KEY,
    IDSAFUser int NULL,
    IDSAFTree int NULL,
    MakeFolder int NULL,
    DelFolder int NULL,
    MakeShortC int NULL,
    DelShortC int NULL,
    SetPRPerty int NULL,
    SAFTreeSortNo int NULL,
    SAFIndex nvarchar(50) NULL
)
GO
CREATE TABLE dbo.SAFUDefault (
    ID int IDENTITY(1,1) PRIMARY KEY,
    IDSAFShortcut int NULL,
    IDSAFUser int NULL,
    IDSAFForms int NULL
)
GO
CREATE TABLE dbo.SAFShortCut (
    ID int IDENTITY(1,1) PRIMARY KEY
)
GO
CREATE TABLE dbo.SAFFile (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(255) NULL,
    FILEPATH nvarchar(1000) NULL,
    FILENAME nvarchar(255) NULL,
    FILEDATA varbinary(max) NULL,
    SAFIndex nvarchar(50) NULL DEFAULT ''
)
GO
CREATE TABLE dbo.SAFNote (
    IDSAFFile int NULL
)
GO
CREATE TABLE dbo.SAFNoteRow (
    IDSAFFile int NULL
)
GO
CREATE TABLE dbo.IndexScripts (
    TableName nvarchar(128) NULL,
    Script nvarchar(max) NULL
)
GO
CREATE TABLE dbo.GDocument (
    ID int IDENTITY(1,1) PRIMARY KEY,
    RefType nvarchar(50) NULL,
    SourceDocNo nvarchar(50) NULL,
    DocDate datetime NULL,
    DocState nvarchar(10) NULL,
    BookState nvarchar(10) NULL,
    DealState nvarchar(10) NULL,
    IDSAFFile int NULL
)
GO
