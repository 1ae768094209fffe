-- Stand-in for the host ERP's tables that SelvoRio's lists read besides requests (Absences):
-- project members, projects and the host's browsers. "if not exists": another product may make the
-- same host table first.
create table if not exists PrProject (ProjectNr nvarchar(30) not null primary key, Description nvarchar(100) null);
create table if not exists PrMember (IDMember int not null primary key, ProjectNr nvarchar(30) not null, res_id int not null);
create table if not exists EbcBrowsers (Name nvarchar(100) not null primary key, BrowseResultCol nvarchar(255) null, BrowseColInfo nvarchar(255) null, BrowseTables nvarchar(255) null);
-- The list type's fields on the host's request page (type 9300, Easy List).
insert into RequestTypeFields values (9300, 1, 'Description', 'Description', null, null);
insert into RequestTypeFields values (9300, 2, 'RequestComments', 'Comments', null, null);
insert into RequestTypeFields values (9300, 3, 'FreeTextField_01', 'Free text 1', null, null);
insert into RequestTypeFields values (9300, 4, 'FreeTextField_02', 'Free text 2', null, null);
insert into RequestTypeFields values (9300, 5, 'FreeTextField_03', 'Free text 3', null, null);
insert into RequestTypeFields values (9300, 6, 'FreeTextField_04', 'Free text 4', null, null);
insert into RequestTypeFields values (9300, 7, 'FreeTextField_05', 'Free text 5', null, null);
insert into RequestTypeFields values (9300, 8, 'FreeTextField_06', 'Free text 6', null, null);
insert into RequestTypeFields values (9300, 9, 'FreeTextField_07', 'Free text 7', null, null);
insert into RequestTypeFields values (9300, 10, 'FreeTextField_08', 'Free text 8', null, null);
insert into RequestTypeFields values (9300, 11, 'FreeTextField_09', 'Free text 9', null, null);
insert into RequestTypeFields values (9300, 12, 'FreeTextField_10', 'Free text 10', null, null);
insert into RequestTypeFields values (9300, 13, 'FreeTextField_11', 'Free text 11', null, null);
insert into RequestTypeFields values (9300, 14, 'FreeBoolField_01', 'Free yes/no 1', null, null);
insert into RequestTypeFields values (9300, 15, 'FreeBoolField_02', 'Free yes/no 2', null, null);
insert into RequestTypeFields values (9300, 16, 'FreeBoolField_03', 'Free yes/no 3', null, null);
insert into RequestTypeFields values (9300, 17, 'FreeBoolField_04', 'Free yes/no 4', null, null);
insert into RequestTypeFields values (9300, 18, 'FreeBoolField_05', 'Free yes/no 5', null, null);
insert into RequestTypeFields values (9300, 19, 'FreeIntField_01', 'Free number 1', null, '1,1;0,0');
insert into RequestTypeFields values (9300, 20, 'FreeIntField_02', 'Free number 2', null, null);
insert into RequestTypeFields values (9300, 21, 'FreeIntField_03', 'Free number 3', null, null);
insert into RequestTypeFields values (9300, 22, 'FreeIntField_04', 'Free number 4', null, null);
insert into RequestTypeFields values (9300, 23, 'FreeIntField_05', 'Free number 5', null, null);
