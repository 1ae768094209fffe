-- Host tables and columns that RalnoNo's merge reads and writes: documents and their attachments,
-- the people's details that a merge offers as person and manager fields, and the codes behind them.

alter table BacoDiscussionFixedTypes add It_UseNumber int not null default 0;
insert into BacoDiscussionFixedGroups (ID, Description) values (2, 'General');
insert into BacoDiscussionFixedTypes (TypeID, GroupID, Description) values (1, 2, 'Template');
insert into BacoDiscussionFixedTypes (TypeID, GroupID, Description) values (2, 2, 'Letter');

alter table humres add usr_id nvarchar(20) null;
alter table humres add repto_id int null;
alter table humres add initialen nvarchar(10) null;
alter table humres add first_name nvarchar(50) null;
alter table humres add middle_name nvarchar(20) null;
alter table humres add sur_name nvarchar(50) null;
alter table humres add telnr_werk nvarchar(30) null;
alter table humres add signature varbinary(max) null;
alter table humres add freefield1 nvarchar(60) null;
alter table humres add freefield2 nvarchar(60) null;
alter table humres add freefield3 nvarchar(60) null;
alter table humres add freefield4 nvarchar(60) null;
alter table humres add freefield5 nvarchar(60) null;
alter table humres add freefield6 nvarchar(60) null;
alter table humres add freefield7 nvarchar(60) null;
alter table humres add freefield8 nvarchar(60) null;
alter table humres add freefield9 nvarchar(60) null;
alter table humres add freefield10 nvarchar(60) null;
alter table humres add freefield11 nvarchar(60) null;
alter table humres add freefield12 nvarchar(60) null;
alter table humres add freefield13 nvarchar(60) null;
alter table humres add freefield14 nvarchar(60) null;
alter table humres add freefield15 nvarchar(60) null;
alter table humres add costcenter nvarchar(8) null;
alter table humres add kstdr_code nvarchar(8) null;
alter table humres add job_title nvarchar(8) null;
alter table humres add task nvarchar(60) null;
alter table humres add loc nvarchar(8) null;
alter table humres add kamer nvarchar(20) null;
alter table humres add predcode nvarchar(4) null;
create table pred (predcode nvarchar(4) not null primary key, aan_oms nvarchar(60) null);
create table hrjbtl (job_title nvarchar(8) not null primary key, descr50 nvarchar(50) null, job_grp nvarchar(8) null, vert_grp nvarchar(8) null);
create table kstpl (kstplcode nvarchar(8) not null primary key, oms25_0 nvarchar(25) null);
create table kstdr (kstdrcode nvarchar(8) not null primary key, oms25_0 nvarchar(25) null);
create table hrloc (loc nvarchar(8) not null primary key, descr50 nvarchar(50) null);
create table hrfree (filetype char(2) not null, reckey nvarchar(8) not null, descr60 nvarchar(60) null);
insert into pred (predcode, aan_oms) values ('MR', 'Dear Sir');
insert into hrjbtl (job_title, descr50, job_grp, vert_grp) values ('ADM', 'Administrator', 'OFF', 'GEN');
insert into kstpl (kstplcode, oms25_0) values ('100', 'Head office');
insert into kstdr (kstdrcode, oms25_0) values ('10', 'General');
insert into hrloc (loc, descr50) values ('HQ', 'Headquarters');
insert into hrfree (filetype, reckey, descr60) values ('JG', 'OFF', 'Office');
insert into hrfree (filetype, reckey, descr60) values ('VG', 'GEN', 'General');
update humres set usr_id = 'admin', initialen = 'A.', first_name = 'Ada', sur_name = 'Admin', mail = 'admin@example.com', telnr_werk = '0100',
  predcode = 'MR', job_title = 'ADM', costcenter = '100', kstdr_code = '10', loc = 'HQ' where res_id = 1;

