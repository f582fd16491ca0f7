-- The tables that the library uses, in SQL Server.
CREATE TABLE [dbo].[User] (
    Id int NOT NULL PRIMARY KEY,
    NickName nvarchar(50) NOT NULL,
    Password nvarchar(200),
    iLevel int
);
CREATE TABLE [dbo].[tblSecurityObjects] (
    iId int IDENTITY(1,1) PRIMARY KEY,
    chProject nvarchar(50),
    chObjectName nvarchar(50),
    iAccessMode int,
    iUserId int,
    iAccessLevel int,
    iDate int,
    iObjectId int,
    chAdv nvarchar(4000)
);
CREATE TABLE [dbo].[OfflineRecordServers] (
    ServerId int NOT NULL PRIMARY KEY,
    ServerName nvarchar(50),
    isActive int
);
CREATE TABLE [dbo].[OfflineCard] (
    CardId int NOT NULL PRIMARY KEY,
    CardNum int,
    RecordServerId int,
    iActive int
);
CREATE TABLE [dbo].[OfflineChannel] (
    ChannelId int NOT NULL PRIMARY KEY,
    Name nvarchar(50),
    ChannelNum int,
    CardId int,
    RecordServerId int,
    chComment nvarchar(200)
);
-- The channel list that InitChannels answers when no user is set.
CREATE TABLE [dbo].[tblOfflineChannel] (
    rsname nvarchar(50),
    chname nvarchar(50),
    chid int,
    chCardN int,
    chchannelnum int
);
