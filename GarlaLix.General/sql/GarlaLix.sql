-- GarlaLix (Easy Office365): the queue of requests to send to the Outlook calendars, the links of
-- requests, request types, employees and documents with Outlook, the folder rules of the e-mail
-- synchronisation, the connections to Microsoft Graph and the logs; and the functions that the
-- calendar synchronisation's SQL calls.
create table GarlaLixQueue (ID int identity(1,1) primary key, RequestID uniqueidentifier not null, RequestHID int null, Action int not null, InProcess bit not null default 0, ExchangeID nvarchar(max) null, RetryCount int not null default 0, LastError nvarchar(max) null, SysCreated datetime null default current_timestamp);
create table GarlaLixRequest (LinkID uniqueidentifier not null primary key, ExchangeID nvarchar(max) null, MasterExchangeID nvarchar(max) null, HTMLContent nvarchar(max) null, Editable bit null, OnlineMeetingUrl nvarchar(max) null);
create table GarlaLixRequestAttendees (RecordID int identity(1,1) primary key, LinkID uniqueidentifier not null, Email nvarchar(255) null, Name nvarchar(255) null, Type nvarchar(20) null, Status nvarchar(30) null, StatusTime datetime null);
create table GarlaLixRequestTypes (LinkID int not null primary key, UseType bit null, ShowAs char(1) null, UsePriority bit null, InviteContactperson bit null, InviteLater bit null, UseColor bit null, Color int null, LocationField int null, UseReminder bit null, SynergyLeading bit null);
create table GarlaLixLog (ID int identity(1,1) primary key, RequestID uniqueidentifier null, RequestHID int null, Email nvarchar(255) null, Direction char(1) null, Url nvarchar(max) null, Json nvarchar(max) null, JsonResponse nvarchar(max) null, Action int null, ExchangeID nvarchar(max) null, Success bit null, Error nvarchar(max) null, SysCreated datetime null);
create table GarlaLixDebugLog (ID int identity(1,1) primary key, Email nvarchar(255) null, Direction char(1) null, ExchangeID nvarchar(max) null, MasterExchangeID nvarchar(max) null, Json nvarchar(max) null, StartDate datetime null, EndDate datetime null, Subject nvarchar(255) null, FoundRequestID uniqueidentifier null, FoundRequestIDMode int null, SynchStartDate datetime null, SysCreated datetime null);
create table GarlaLixDebugLogEmail (ID int identity(1,1) primary key, Email nvarchar(255) null, ExchangeID nvarchar(max) null, ConversationId nvarchar(max) null, ConversationIndex nvarchar(max) null, internetMessageId nvarchar(max) null, Subject nvarchar(255) null, Json nvarchar(max) null, IsInbox bit null, InReplyToId nvarchar(max) null, ReferencesId nvarchar(max) null, FoundRequestID uniqueidentifier null, FoundDocumentID uniqueidentifier null, LogMessage nvarchar(max) null, SysCreated datetime null);
create table GarlaLixConnections (ID int identity(1,1) primary key, Name nvarchar(30) not null, ConnectionInfo nvarchar(max) null, AuthToken nvarchar(max) null, SysModified datetime null);
create table GarlaLixEmailSettings (ID int identity(1,1) primary key, Active bit not null default 1, Description nvarchar(100) null, Folder nvarchar(255) not null, DocumentType int null, RequestType int null, KeepRepliesTogether bit not null default 0, TrackSentItems bit not null default 0, AllowDuplicateRequests bit not null default 0, AllowDuplicateDocuments bit not null default 0, UpdateDocumentInRequest bit not null default 0, MarkAsRead bit not null default 0, CreateRequestMoment char(1) null, SysCreated datetime null, SysModified datetime null);
create table GarlaLixHumres (LinkID int not null primary key, Calendars nvarchar(max) null, MailBoxes nvarchar(max) null, MailBoxesOut nvarchar(max) null);
create table GarlaLixBacoDiscussions (LinkID uniqueidentifier not null primary key, internetMessageId nvarchar(max) null);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaLixRequestTypes', 'ShowAs', 'B', 'Busy', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaLixRequestTypes', 'ShowAs', 'W', 'Working elsewhere', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaLixRequestTypes', 'ShowAs', 'O', 'Out of office', 0);
GO
-- The location of a request: the free text field that its type names as location field.
create function dbo.GarlaLix_Appointment_Location(@ID uniqueidentifier, @Type int) returns nvarchar(255) as
begin
    return (select case lf.Property when 'FreeTextField_01' then la.FreeTextField_01 when 'FreeTextField_02' then la.FreeTextField_02 when 'FreeTextField_03' then la.FreeTextField_03 when 'FreeTextField_04' then la.FreeTextField_04 when 'FreeTextField_05' then la.FreeTextField_05 end
            from Absences la inner join GarlaLixRequestTypes lt on lt.LinkID = @Type inner join RequestFields lf on lf.ID = lt.LocationField
            where la.ID = @ID)
end
GO
-- Whether a request becomes a Teams meeting (0 no, 1 yes): no request field holds it here.
create function dbo.GarlaLix_Appointment_CreateTeams(@ID uniqueidentifier, @Type int) returns int as
begin
    return (select 0)
end
GO
-- The request field that holds the Teams choice of a type, with its values for online and not online: none here.
create function dbo.GarlaLix_Appointment_IsTeamsProperty(@ID uniqueidentifier, @Type int) returns table as
return (select tf.Property, 1 as OnlineValue, 0 as OfflineValue from RequestFields tf where 1 = 0)
