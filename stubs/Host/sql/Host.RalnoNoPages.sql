-- Host tables, columns and seed rows that RalnoNo's pages and extensions read: the order of the
-- codes, the document types' options, tags, HR free fields, roles and functions, and the accounts,
-- contacts and projects that the host's cards and searches show.
alter table BacoDiscussionFixedTypes add BlockHiddenManEntry nvarchar(1) not null default '';
alter table BacoDiscussionFixedTypes add Cr_Security int not null default 0;
alter table BacoDiscussionFixedTypes add SystemType int not null default 0;
alter table humres add comp nvarchar(3) null;
update humres set comp = '100';

create table Tags (ID int not null primary key, Tag nvarchar(60) not null);
alter table HRFreeFields add TableName nvarchar(60) null;
alter table HRFreeFields add TextField1 nvarchar(60) null;
alter table HRFreeFields add TextField2 nvarchar(60) null;
alter table HRFreeFields add TextField3 nvarchar(60) null;
alter table HRFreeFields add TextField4 nvarchar(60) null;
alter table HRFreeFields add TextField5 nvarchar(60) null;
alter table HRFreeFields add DateField1 nvarchar(60) null;
alter table HRFreeFields add DateField2 nvarchar(60) null;
alter table HRFreeFields add DateField3 nvarchar(60) null;
alter table HRFreeFields add DateField4 nvarchar(60) null;
alter table HRFreeFields add DateField5 nvarchar(60) null;
alter table HRFreeFields add NumberField1 nvarchar(60) null;
alter table HRFreeFields add NumberField2 nvarchar(60) null;
alter table HRFreeFields add NumberField3 nvarchar(60) null;
alter table HRFreeFields add NumberField4 nvarchar(60) null;
alter table HRFreeFields add NumberField5 nvarchar(60) null;
create table BacoFunctions (ID int not null primary key, Description nvarchar(100) null);
insert into BacoFunctions (ID, Description) values (258, 'Document management: all document types');
insert into BacoFunctions (ID, Description) values (1001, 'Documents: create');
insert into HrRoleDefs (ID, Description, Type) values (90, 'Manager', 0);
insert into HrRoleDefs (ID, Description, Type) values (93, 'Document merge', 0);

alter table cicmpy add cnt_id uniqueidentifier null;
alter table cicmpy add cmp_code nvarchar(20) null;
alter table cicmpy add cmp_type char(1) null;
alter table cicmpy add cmp_fctry nvarchar(3) null;
alter table cicmpy add debnr nvarchar(20) null;
alter table cicmpy add crdnr nvarchar(20) null;
alter table cicntp add cnt_f_name nvarchar(50) null;
alter table cicntp add cnt_l_name nvarchar(50) null;
alter table cicntp add cnt_dept nvarchar(10) null;
create table PrProject (ProjectNr nvarchar(30) not null primary key, Description nvarchar(100) null, ParentProject nvarchar(30) null, Status char(1) not null default 'A');
insert into cicmpy (cmp_wwn, cnt_id, cmp_code, cmp_name, cmp_type, cmp_fctry, debnr) values ('0c0a0001-0000-4000-8000-000000000001', '0c0b0001-0000-4000-8000-000000000001', '1001', 'Northwind Traders', 'C', 'NL', '1001');
insert into cicmpy (cmp_wwn, cnt_id, cmp_code, cmp_name, cmp_type, cmp_fctry, debnr) values ('0c0a0001-0000-4000-8000-000000000002', '0c0b0001-0000-4000-8000-000000000002', '1002', 'Contoso Ltd', 'C', 'GB', '1002');
insert into cicntp (cnt_id, cmp_wwn, cnt_f_name, cnt_l_name, fullname, cnt_email) values ('0c0b0001-0000-4000-8000-000000000001', '0c0a0001-0000-4000-8000-000000000001', 'Nancy', 'Davolio', 'Nancy Davolio', 'nancy@example.com');
insert into cicntp (cnt_id, cmp_wwn, cnt_f_name, cnt_l_name, fullname, cnt_email) values ('0c0b0001-0000-4000-8000-000000000002', '0c0a0001-0000-4000-8000-000000000002', 'Ken', 'Sanchez', 'Ken Sanchez', 'ken@example.com');
insert into PrProject (ProjectNr, Description) values ('P100', 'Office move');
insert into PrProject (ProjectNr, Description, ParentProject) values ('P110', 'Office move - furniture', 'P100');
insert into PrProject (ProjectNr, Description) values ('P200', 'Website');
