-- Stand-in for the host ERP's own tables that the parts read and write, with the few seed rows the
-- host needs: one administrator, two more employees, one company, two languages.
create table HostSettings (Name nvarchar(100) not null primary key, Value nvarchar(max) null);

create table humres (res_id int not null primary key, fullname nvarchar(100) null, blocked bit not null default 0, emp_stat char(1) null, mail nvarchar(255) null,
  freefield16 bit not null default 0, freefield17 bit not null default 0, freefield18 bit not null default 0, freefield19 bit not null default 0, freefield20 bit not null default 0);
insert into humres (res_id, fullname, blocked) values (1, 'Administrator', 0);
insert into humres (res_id, fullname, blocked) values (2, 'Ann Example', 0);
insert into humres (res_id, fullname, blocked) values (3, 'Bob Blocked', 1);

create table bedryf (bedrnr nvarchar(3) not null primary key, bedrnm nvarchar(60) null, Active bit not null default 1, BackOfficeEnabled bit not null default 0);
insert into bedryf (bedrnr, bedrnm, Active, BackOfficeEnabled) values ('100', 'Host Demo Company', 1, 0);

create table Taal (taalcode nvarchar(2) not null primary key, oms_org nvarchar(60) null, oms_native nvarchar(60) null);
insert into Taal (taalcode, oms_org, oms_native) values ('EN', 'English', null);
insert into Taal (taalcode, oms_org, oms_native) values ('NL', 'Dutch', 'Nederlands');

create table Terms (ID int not null, LanguageCode nvarchar(2) not null, Description nvarchar(255) null);
create table RequestFieldLabels (TermID int not null, xmlvalue nvarchar(max) null);

create table DDTests (TableName nvarchar(60) not null, FieldName nvarchar(60) not null, DatabaseChar nvarchar(10) not null, Description nvarchar(100) null, TermID int not null default 0);

-- The business components (entities) and their props, as the host describes them.
create table EbcComponents (CompId int not null primary key, TermId int not null default 0, Description nvarchar(100) null, ComponentTypeId int not null default 0, BaseTable nvarchar(60) null, ComponentName nvarchar(128) null, GroupId int null);
create table EbcComponentRelations (CompId1 int not null, CompId2 int not null, CompRelationTypeId int not null default 0);
create table EbcProps (CompId int not null, PropName nvarchar(60) not null, CaptionTermId int not null default 0, Caption nvarchar(100) null, CaptionSuffixTermID int not null default 0, CaptionSuffix nvarchar(100) null, PropTypeId int null);

create table HrRoleDefs (ID int not null primary key, Description nvarchar(100) null, Type int not null default 0);
create table AbsenceMainTypes (ID int not null primary key, Description nvarchar(100) null, DescriptionTermID int not null default 0);
create table AbsenceTypes (ID int not null primary key, MainType int not null, Description nvarchar(100) null, DescriptionTermID int not null default 0, Active bit not null default 1);
create table Absences (ID uniqueidentifier not null primary key, Type int null, EmpID int null, Description nvarchar(255) null, FreeTextField_03 nvarchar(255) null, RequestComments nvarchar(max) null, SysCreated datetime null, SysModified datetime null);
create table BacoDiscussionFixedGroups (ID int not null primary key, Description nvarchar(100) null);
create table BacoDiscussionFixedTypes (TypeID int not null primary key, GroupID int not null, Description nvarchar(100) null, Active bit not null default 1,
  Ac_Use int not null default 1, As_Use int not null default 0, Fi_Use int not null default 0, It_Use int not null default 0, Pr_Use int not null default 0, Re_Use int not null default 1,
  Opportunity_Use int not null default 0, Sms_Contract_Use int not null default 0, Sms_Config_Use int not null default 0, VersionType char(1) not null default 'N');

-- Documents (with their numbering), the files on records, and the workflow tasks of requests.
create table BacoDiscussions (ID uniqueidentifier not null primary key, HID int null, Type int not null, ParentID uniqueidentifier null, Subject nvarchar(255) null, Body nvarchar(max) null,
  Version int null, Document varbinary(max) null, Filename nvarchar(255) null, ProjectNr nvarchar(30) null, Class_01 nvarchar(30) null, Item nvarchar(30) null, Tags nvarchar(max) null,
  Person int null, CreatedBy int null, CreatedByFullname nvarchar(100) null, ModifiedBy int null, ModifiedByFullName nvarchar(100) null, Associate uniqueidentifier null,
  AccContactID uniqueidentifier null, cnt_id uniqueidentifier null, SecurityLevel int not null default 10, OpportunityID int null, IsEmail bit not null default 0,
  CreatedDate datetime null default current_timestamp, SysCreated datetime null, SysModified datetime null);
create trigger BacoDiscussionsNew after insert on BacoDiscussions when new.HID is null begin
    update BacoDiscussions set HID = (select coalesce(max(HID), 0) + 1 from BacoDiscussions) where ID = new.ID;
end;
create table Attachments (ID uniqueidentifier not null primary key, Entity nvarchar(40) not null, EntityType int not null, VersionID int null,
  Attachment varbinary(max) null, AttachmentFileName nvarchar(255) null, AttachmentFileExtension nvarchar(10) null);
create table RequestTasks (ID int identity(1,1) primary key, RequestID uniqueidentifier not null, EmpID int not null, WorkflowRead bit not null default 0);

insert into Terms (ID, LanguageCode, Description) values (990, 'EN', 'Terms (customized)');
insert into Terms (ID, LanguageCode, Description) values (50001, 'EN', 'Easy menu');
insert into Terms (ID, LanguageCode, Description) values (50001, 'NL', 'Eenvoudig menu');
insert into RequestFieldLabels (TermID, xmlvalue) values (60001, '<langs><lang code="EN">Project code</lang><lang code="NL">Projectcode</lang></langs>');
