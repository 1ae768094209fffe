-- Stand-in for the host ERP's own tables that the parts read and write, with the few seed rows the
-- host needs: one administrator, two more employees, one company, two languages.
create table HostSettings (Name nvarchar(100) not null primary key, Value nvarchar(max) null);

create table humres (res_id int not null primary key, fullname nvarchar(100) null, blocked bit not null default 0, emp_stat char(1) null, mail nvarchar(255) null,
  email nvarchar(255) null, telnr_prv2 nvarchar(50) null, telnr_werk2 nvarchar(50) null,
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
-- The host's standard terms per language (Terms above holds the customer's overrides).
create table HostStandardTerms (ID int not null, LanguageCode nvarchar(2) not null, Description nvarchar(255) not null, primary key (ID, LanguageCode));
insert into HostStandardTerms (ID, LanguageCode, Description) values (1795, 'EN', 'Mandatory');
insert into HostStandardTerms (ID, LanguageCode, Description) values (1795, 'NL', 'Verplicht');
insert into HostStandardTerms (ID, LanguageCode, Description) values (26605, 'EN', 'Updated');
insert into HostStandardTerms (ID, LanguageCode, Description) values (26605, 'NL', 'Bijgewerkt');
insert into HostStandardTerms (ID, LanguageCode, Description) values (50001, 'EN', 'Menu');
insert into HostStandardTerms (ID, LanguageCode, Description) values (50001, 'NL', 'Menu');
create table RequestFieldLabels (TermID int not null, xmlvalue nvarchar(max) null, RequestType int null, FieldID int null, FieldIDGUID uniqueidentifier null);

create table DDTests (TableName nvarchar(60) not null, FieldName nvarchar(60) not null, DatabaseChar nvarchar(10) not null, Description nvarchar(100) null, TermID int not null default 0, SeqNr int not null default 0);

-- The business components (entities) and their props, as the host describes them.
create table EbcComponents (CompId int not null primary key, TermId int not null default 0, Description nvarchar(100) null, ComponentTypeId int not null default 0, BaseTable nvarchar(60) null, ComponentName nvarchar(128) null, GroupId int null);
create table EbcComponentRelations (CompId1 int not null, CompId2 int not null, CompRelationTypeId int not null default 0);
create table EbcProps (CompId int not null, PropName nvarchar(60) not null, CaptionTermId int not null default 0, Caption nvarchar(100) null, CaptionSuffixTermID int not null default 0, CaptionSuffix nvarchar(100) null, PropTypeId int null);

create table HrRoleDefs (ID int not null primary key, Description nvarchar(100) null, Type int not null default 0);
create table AbsenceMainTypes (ID int not null primary key, Description nvarchar(100) null, DescriptionTermID int not null default 0);
create table AbsenceTypes (ID int not null primary key, MainType int not null, Description nvarchar(100) null, DescriptionTermID int not null default 0, Active bit not null default 1,
  InitialStatus int not null default 0, ApproveRole int null, RealizeRole int null);
-- Requests, with the fields that the products use; a new one gets the next human ID (HID), the
-- starting status of its type, and a workflow task for its employee.
create table Absences (ID uniqueidentifier not null primary key, HID int null, Type int null, Status int not null default 0, EmpID int null,
  Description nvarchar(255) null, RequestComments nvarchar(max) null, WorkflowComments nvarchar(max) null,
  StartDate datetime null default (getdate()), EndDate datetime null, StartDateActual datetime null, EndDateActual datetime null, Approved datetime null,
  Priority int not null default 3, Private bit not null default 0, Hours float null, ProjectNumber nvarchar(30) null, SecurityLevel int null,
  EntryGuid uniqueidentifier null, LineID uniqueidentifier null, CustomerID nvarchar(40) null, CustomerContactID nvarchar(40) null, DocumentID nvarchar(40) null,
  RelatedRequestID nvarchar(40) null, OpportunityID uniqueidentifier null, ProcessFlowTemplate uniqueidentifier null, Stage int null, TimesheetAction int null,
  FreeTextField_01 nvarchar(255) null, FreeTextField_02 nvarchar(255) null, FreeTextField_03 nvarchar(255) null, FreeTextField_04 nvarchar(255) null, FreeTextField_05 nvarchar(255) null,
  FreeTextField_06 nvarchar(255) null, FreeTextField_07 nvarchar(255) null, FreeTextField_08 nvarchar(255) null, FreeTextField_09 nvarchar(255) null, FreeTextField_10 nvarchar(255) null,
  FreeTextField_11 nvarchar(255) null, FreeTextField_12 nvarchar(255) null, FreeTextField_13 nvarchar(255) null, FreeTextField_14 nvarchar(255) null, FreeTextField_15 nvarchar(255) null,
  FreeIntField_01 int null, FreeIntField_02 int null, FreeIntField_03 int null, FreeIntField_04 int null, FreeIntField_05 int null,
  FreeBoolField_01 bit null, FreeBoolField_02 bit null, FreeBoolField_03 bit null, FreeBoolField_04 bit null, FreeBoolField_05 bit null,
  FreeGuidField_01 uniqueidentifier null, FreeGuidField_02 uniqueidentifier null, FreeGuidField_03 uniqueidentifier null, FreeGuidField_04 uniqueidentifier null, FreeGuidField_05 uniqueidentifier null,
  FreeDateField_01 datetime null, FreeDateField_02 datetime null, FreeDateField_03 datetime null, FreeDateField_04 datetime null, FreeDateField_05 datetime null,
  Creator int null, Modifier int null, SysCreator int null, SysModifier int null, SysCreated datetime null, SysModified datetime null);
create trigger AbsencesNew after insert on Absences begin
    update Absences set HID = (select coalesce(max(HID), 0) + 1 from Absences) where ID = new.ID and HID is null;
    update Absences set Status = (select t.InitialStatus from AbsenceTypes t where t.ID = new.Type) where ID = new.ID and new.Status = 0 and exists(select * from AbsenceTypes t where t.ID = new.Type and t.InitialStatus <> 0);
    insert into RequestTasks (RequestID, EmpID, WorkflowRead) select new.ID, new.EmpID, 0 where new.EmpID is not null;
end;
-- The layout of a request type on the host's request page: its fields in order, their captions,
-- defaults and choices ("value,caption;...").
create table RequestTypeFields (AbsenceTypesID int not null, Sequence int not null, FieldName nvarchar(60) not null, Caption nvarchar(100) null, DefaultValue nvarchar(255) null, Options nvarchar(255) null);
create table RequestTypeStatus (AbsenceTypesID int not null, StatusID int not null, Description nvarchar(100) null, DescriptionTermID int not null default 0, OrderID int not null default 0);
create table XMLData (ID uniqueidentifier not null primary key, Data nvarchar(max) null, Syscreated datetime null, Syscreator int null, Sysmodified datetime null, Sysmodifier int null);
-- The fields of a request type, with their options.
create table RequestFieldOptions (ID uniqueidentifier not null primary key default (newid()), RequestType int not null, FieldID int not null, Position int not null default 0,
  DefaultString nvarchar(max) null, Columns int null, Front bit not null default 0, Edit_Open bit not null default 1, Edit_Approved bit not null default 1,
  Edit_Realized bit not null default 0, Edit_Processed bit not null default 0, EditOption_1 int null, Mandatory_Open bit not null default 0,
  Mandatory_Approved bit not null default 0, Selection nvarchar(max) null, RefType int null, SelectionOption_1 int null, IsLeadingAccount bit not null default 0);
-- Accounts and contacts.
create table cicmpy (cmp_wwn uniqueidentifier not null primary key, cmp_name nvarchar(100) null);
create table cicntp (cnt_id nvarchar(40) not null primary key, cmp_wwn uniqueidentifier null, FullName nvarchar(100) null, cnt_email nvarchar(255) null, cnt_f_mobile nvarchar(50) null, active_y bit not null default 1, sysmodified datetime null);
create table BacoDiscussionFixedGroups (ID int not null primary key, Description nvarchar(100) null);
create table BacoDiscussionFixedTypes (TypeID int not null primary key, GroupID int not null, Description nvarchar(100) null, Active bit not null default 1,
  Ac_Use int not null default 1, As_Use int not null default 0, Fi_Use int not null default 0, It_Use int not null default 0, Pr_Use int not null default 0, Re_Use int not null default 1,
  Opportunity_Use int not null default 0, Sms_Contract_Use int not null default 0, Sms_Config_Use int not null default 0, VersionType char(1) not null default 'N');

-- Documents (with their numbering), the files on records, and the workflow tasks of requests.
create table BacoDiscussions (ID uniqueidentifier not null primary key, HID int null, Type int not null, ParentID uniqueidentifier null, Subject nvarchar(255) null, Body nvarchar(max) null,
  Version int null, Document varbinary(max) null, Filename nvarchar(255) null, ProjectNr nvarchar(30) null, Class_01 nvarchar(30) null, Item nvarchar(30) null, Tags nvarchar(max) null,
  Person int null, CreatedBy int null, CreatedByFullname nvarchar(100) null, ModifiedBy int null, ModifiedByFullName nvarchar(100) null, Associate uniqueidentifier null,
  AccContactID uniqueidentifier null, cnt_id uniqueidentifier null, SecurityLevel int not null default 10, OpportunityID int null, IsEmail bit not null default 0,
  Status int null, RequestID nvarchar(40) null, CreatedDate datetime null default current_timestamp, SysCreated datetime null, SysModified datetime null);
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
