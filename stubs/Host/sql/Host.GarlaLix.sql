-- Stand-in for the host ERP's tables and columns that GarlaLix reads and writes: requests with
-- their workflow tasks and files, request types and fields, employees' mail and free fields,
-- accounts and contacts, documents with their mail data and pictures, and a few seed rows.

alter table AbsenceTypes add UseInCalendar bit not null default 1;
alter table AbsenceTypes add PlanAbsence bit not null default 0;
alter table AbsenceTypes add BalanceUse int not null default 1;
create table RequestFields (ID int not null primary key, Property nvarchar(60) not null, Description nvarchar(100) null);

alter table humres add emp_type char(1) not null default 'E';
create table HRFreeFields (CompanyNr nvarchar(3) not null, YesNoField1 nvarchar(60) null, YesNoField2 nvarchar(60) null, YesNoField3 nvarchar(60) null, YesNoField4 nvarchar(60) null, YesNoField5 nvarchar(60) null);


create table MailMessages (DocumentID uniqueidentifier not null primary key, MailConversationID nvarchar(max) null, MailConversationIndex nvarchar(max) null, MailSubject nvarchar(255) null, MailFrom nvarchar(255) null, MailOnBehalf nvarchar(255) null, MailTo nvarchar(max) null, MailCC nvarchar(max) null, MailSentOn datetime null);
create table DocumentPictures (ID nvarchar(40) not null primary key, DocumentID uniqueidentifier null, FileName nvarchar(255) null, Picture image null);
alter table BacoDiscussionFixedTypes add AllowScripting bit not null default 0;
alter table BacoDiscussionFixedTypes add Ac_Selection nvarchar(max) null;
alter table BacoDiscussionFixedTypes add As_Default nvarchar(60) null;
alter table BacoDiscussionFixedTypes add It_Default nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Opportunity_Default nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Sms_Contract_Default nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Sms_Config_Default nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Pr_Default nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Re_Type nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Re_Status nvarchar(60) null;
alter table BacoDiscussionFixedTypes add Re_Selection nvarchar(max) null;
alter table BacoDiscussionFixedTypes add AllowReplies bit not null default 1;

-- Seed: mail addresses, request types (an agenda main type with a meeting and a visit type, and
-- a mail type), request fields, a document type for mail and one account with a contact.
update humres set mail = 'admin@example.com' where res_id = 1;
update humres set mail = 'ann@example.com' where res_id = 2;
insert into HRFreeFields (CompanyNr, YesNoField1, YesNoField2, YesNoField3, YesNoField4, YesNoField5) values ('100', 'Calendar sync', 'E-mail sync', 'Yes/no 3', 'Yes/no 4', 'Yes/no 5');
insert into AbsenceMainTypes (ID, Description) values (10, 'Agenda');
insert into AbsenceMainTypes (ID, Description) values (20, 'Mail');
insert into AbsenceTypes (ID, MainType, Description) values (101, 10, 'Meeting');
insert into AbsenceTypes (ID, MainType, Description) values (102, 10, 'Visit');
insert into AbsenceTypes (ID, MainType, Description) values (201, 20, 'Mail handling');
insert into RequestFields (ID, Property, Description) values (6, 'StartDate', 'Start date');
insert into RequestFields (ID, Property, Description) values (8, 'EndDate', 'End date');
insert into RequestFields (ID, Property, Description) values (30, 'CustomerID', 'Account');
insert into RequestFields (ID, Property, Description) values (31, 'CustomerContactID', 'Contact');
insert into RequestFields (ID, Property, Description) values (42, 'FreeTextField_01', 'Free text 1');
insert into RequestFields (ID, Property, Description) values (43, 'FreeTextField_02', 'Free text 2');
insert into RequestFields (ID, Property, Description) values (44, 'FreeTextField_03', 'Free text 3');
insert into RequestFields (ID, Property, Description) values (45, 'FreeTextField_04', 'Free text 4');
insert into RequestFields (ID, Property, Description) values (46, 'FreeTextField_05', 'Free text 5');
insert into RequestFieldOptions (RequestType, FieldID) values (101, 6);
insert into RequestFieldOptions (RequestType, FieldID) values (101, 8);
insert into RequestFieldOptions (RequestType, FieldID) values (102, 6);
insert into RequestFieldOptions (RequestType, FieldID) values (102, 8);
insert into BacoDiscussionFixedGroups (ID, Description) values (1, 'Correspondence');
insert into BacoDiscussionFixedTypes (TypeID, GroupID, Description) values (11, 1, 'E-mail');
insert into cicmpy (cmp_wwn, cmp_name) values ('6f1c2d3e-0000-4000-8000-000000000001', 'Customer Ltd');
insert into cicntp (cnt_id, cmp_wwn, FullName, cnt_email) values ('6f1c2d3e-0000-4000-8000-000000000002', '6f1c2d3e-0000-4000-8000-000000000001', 'Carl Customer', 'carl@customer.example');
-- The agenda types' fields on the host's request page.
insert into RequestTypeFields values (101, 1, 'Description', 'Description', null, null);
insert into RequestTypeFields values (101, 2, 'EmployeeID', 'Employee', null, null);
insert into RequestTypeFields values (101, 3, 'StartDate', 'Start', null, null);
insert into RequestTypeFields values (101, 4, 'EndDate', 'End', null, null);
insert into RequestTypeFields values (101, 5, 'FreeTextField_01', 'Location', null, null);
insert into RequestTypeFields values (101, 6, 'CustomerContactID', 'Contact', null, null);
insert into RequestTypeFields values (101, 7, 'RequestComments', 'Comments', null, null);
insert into RequestTypeFields select 102, Sequence, FieldName, Caption, DefaultValue, Options from RequestTypeFields where AbsenceTypesID = 101;
insert into RequestTypeFields select 201, Sequence, FieldName, Caption, DefaultValue, Options from RequestTypeFields where AbsenceTypesID = 101;
