-- Stand-in for the host ERP's own tables that the parts read and write, with the few seed rows the
-- host needs: one administrator, two more employees, one company, two languages.
create table HostSettings (Name nvarchar(100) not null primary key, Value nvarchar(max) null);

create table humres (res_id int not null primary key, fullname nvarchar(100) null, blocked bit not null default 0, emp_stat char(1) null);
insert into humres (res_id, fullname, blocked) values (1, 'Administrator', 0);
insert into humres (res_id, fullname, blocked) values (2, 'Ann Example', 0);
insert into humres (res_id, fullname, blocked) values (3, 'Bob Blocked', 1);

create table bedryf (bedrnr nvarchar(3) not null primary key, bedrnm nvarchar(60) null, Active bit not null default 1, BackOfficeEnabled bit not null default 0);
insert into bedryf (bedrnr, bedrnm, Active, BackOfficeEnabled) values ('100', 'Host Demo Company', 1, 0);

create table Taal (taalcode nvarchar(2) not null primary key, oms_org nvarchar(60) null, oms_native nvarchar(60) null);
insert into Taal (taalcode, oms_org, oms_native) values ('EN', 'English', null);
insert into Taal (taalcode, oms_org, oms_native) values ('NL', 'Dutch', 'Nederlands');

create table Terms (ID int not null, LanguageCode nvarchar(2) not null, Description nvarchar(255) null);
create table RequestFieldLabels (TermID int not null, xmlvalue nvarchar(max) null, RequestType int null, FieldID int null, FieldIDGUID uniqueidentifier null);

create table DDTests (TableName nvarchar(60) not null, FieldName nvarchar(60) not null, DatabaseChar nvarchar(10) not null, Description nvarchar(100) null, TermID int not null default 0, SeqNr int not null default 0);

-- The business components (entities) and their props, as the host describes them.
create table EbcComponents (CompId int not null primary key, TermId int not null default 0, Description nvarchar(100) null, ComponentTypeId int not null default 0, BaseTable nvarchar(60) null, ComponentName nvarchar(128) null, GroupId int null);
create table EbcComponentRelations (CompId1 int not null, CompId2 int not null, CompRelationTypeId int not null default 0);
create table EbcProps (CompId int not null, PropName nvarchar(60) not null, CaptionTermId int not null default 0, Caption nvarchar(100) null, CaptionSuffixTermID int not null default 0, CaptionSuffix nvarchar(100) null, PropTypeId int null);

create table HrRoleDefs (ID int not null primary key, Description nvarchar(100) null, Type int not null default 0);
create table AbsenceMainTypes (ID int not null primary key, Description nvarchar(100) null, DescriptionTermID int not null default 0);
create table AbsenceTypes (ID int not null primary key, MainType int not null, Description nvarchar(100) null, DescriptionTermID int not null default 0, Active bit not null default 1);
create table Absences (ID uniqueidentifier not null primary key, HID int null, Type int null, Status int not null default 0, EmpID int null, ProjectNumber nvarchar(30) null, SecurityLevel int null, Description nvarchar(255) null, LineID uniqueidentifier null, RequestComments nvarchar(max) null, FreeTextField_01 nvarchar(255) null, FreeTextField_02 nvarchar(255) null, FreeTextField_03 nvarchar(255) null, FreeTextField_04 nvarchar(255) null, FreeTextField_05 nvarchar(255) null, FreeTextField_06 nvarchar(255) null, FreeTextField_07 nvarchar(255) null, FreeTextField_08 nvarchar(255) null, FreeTextField_09 nvarchar(255) null, FreeTextField_10 nvarchar(255) null, FreeTextField_11 nvarchar(255) null, FreeBoolField_01 bit null, FreeBoolField_02 bit null, FreeBoolField_03 bit null, FreeBoolField_04 bit null, FreeBoolField_05 bit null, FreeIntField_01 int null, FreeIntField_02 int null, FreeIntField_03 int null, FreeIntField_04 int null, FreeIntField_05 int null, SysCreated datetime null, SysModified datetime null);
create table BacoDiscussionFixedGroups (ID int not null primary key, Description nvarchar(100) null);
create table BacoDiscussionFixedTypes (TypeID int not null primary key, GroupID int not null, Description nvarchar(100) null, Active bit not null default 1);

insert into Terms (ID, LanguageCode, Description) values (990, 'EN', 'Terms (customized)');
insert into Terms (ID, LanguageCode, Description) values (50001, 'EN', 'Easy menu');
insert into Terms (ID, LanguageCode, Description) values (50001, 'NL', 'Eenvoudig menu');
insert into RequestFieldLabels (TermID, xmlvalue) values (60001, '<langs><lang code="EN">Project code</lang><lang code="NL">Projectcode</lang></langs>');
