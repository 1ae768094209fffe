-- Stand-in for the host ERP's tables that SelvoRio's lists read besides requests (Absences): the
-- parameters of a request (XMLData), the statuses of a request type, the fields of a request type,
-- project members, projects and the host's browsers. "if not exists": another product may make the
-- same host table first.
create table if not exists XMLData (ID uniqueidentifier not null primary key, Data nvarchar(max) null, Syscreated datetime null, Syscreator int null, Sysmodified datetime null, Sysmodifier int null);
create table if not exists RequestTypeStatus (AbsenceTypesID int not null, StatusID int not null, Description nvarchar(60) null, DescriptionTermID int not null default 0, OrderID int not null default 0);
create table if not exists RequestFieldOptions (ID uniqueidentifier not null primary key, RequestType int not null, FieldID int not null, Position int null, DefaultString nvarchar(max) null, Columns int null, Front bit null);
create table if not exists PrProject (ProjectNr nvarchar(30) not null primary key, Description nvarchar(100) null);
create table if not exists PrMember (IDMember int not null primary key, ProjectNr nvarchar(30) not null, res_id int not null);
create table if not exists EbcBrowsers (Name nvarchar(100) not null primary key, BrowseResultCol nvarchar(255) null, BrowseColInfo nvarchar(255) null, BrowseTables nvarchar(255) null);
