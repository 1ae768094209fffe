-- SelmeRo's own tables: the connections to the signing service (client id, secret and the OAuth
-- token kept as JSON), the log of sent dossiers, the progress per request and the iDIN identity
-- of a signer.
create table SelmeRoConnections (ID int identity(1,1) primary key, Name nvarchar(100) null, ClientId int null, Secret nvarchar(255) null, OAuth nvarchar(max) null, SysCreated datetime null, SysCreator int null, SysModified datetime null, SysModifier int null);

create table SelmeRoLog (ID int identity(1,1) primary key, RequestID nvarchar(50) null, RequestHID int null, RequestDescription nvarchar(255) null, StiplyID int null, ConnectionId int null, DocumentSignCount int null, DocumentAttachmentCount int null, HasGeneralConditions int null, SMSCount int null, iDinCount int null, iDinCompleteCount int null, IsCompleted bit not null default 0, IsRejected bit not null default 0, SysCreated datetime not null default CURRENT_TIMESTAMP, SysModified datetime not null default CURRENT_TIMESTAMP);

create table SelmeRoStatus (ID int identity(1,1) primary key, RequestID nvarchar(50) null, Action nvarchar(100) null, ActionDate datetime null, Details nvarchar(255) null, IP nvarchar(50) null, Location nvarchar(100) null, System nvarchar(100) null, Syscreator int null);

create table SelmeRoiDin (ID int identity(1,1) primary key, RequestID nvarchar(50) null, Name nvarchar(255) null, DateOfBirth datetime null, Gender nvarchar(20) null, Address nvarchar(255) null, Email nvarchar(255) null, Phone nvarchar(50) null, Bin nvarchar(255) null);
