-- Stand-in for the host tables and rows that QuavaVan (Easy Verify) reads: the stored procedures of
-- the database (SQL Server's catalog, with its sp_configure) and its CLR assemblies and functions,
-- the groups, components, props and basic types of the business components, and the allowed codes
-- of the rules' fields (DDTests).
create table HostProcedures (Name nvarchar(128) not null primary key, Body nvarchar(max) not null);
create table HostProcedureParameters (ProcedureName nvarchar(128) not null, Name nvarchar(128) not null, Position int not null, DataType nvarchar(128) not null, MaxLength int null, Mode nvarchar(10) not null);
create table HostAssemblies (Name nvarchar(128) collate nocase not null primary key, Path nvarchar(max) not null);
create table HostFunctions (Name nvarchar(128) collate nocase not null primary key, AssemblyName nvarchar(128) collate nocase not null, ClassName nvarchar(256) not null, Method nvarchar(128) not null, Columns nvarchar(max) null);
GO
create procedure sp_configure @configname nvarchar(35) as
select @configname as name, 0 as minimum, 1 as maximum, 0 as config_value, 0 as run_value;
GO

create table EbcGroups (GroupId int not null primary key, GroupName nvarchar(100) not null);
create table EbcBasicTypes (BasicTypeId int not null primary key, Description nvarchar(60) not null);
create table EbcPropTypes (PropTypeId int not null primary key, BasicTypeId int not null);
insert into EbcBasicTypes (BasicTypeId, Description) values (0, 'String');
insert into EbcBasicTypes (BasicTypeId, Description) values (1, 'Integer');
insert into EbcBasicTypes (BasicTypeId, Description) values (2, 'Double');
insert into EbcBasicTypes (BasicTypeId, Description) values (3, 'Boolean');
insert into EbcBasicTypes (BasicTypeId, Description) values (4, 'DateTime');
insert into EbcBasicTypes (BasicTypeId, Description) values (5, 'Guid');
insert into EbcBasicTypes (BasicTypeId, Description) values (6, 'Binary');
insert into EbcPropTypes (PropTypeId, BasicTypeId) select BasicTypeId, BasicTypeId from EbcBasicTypes;
insert into EbcGroups (GroupId, GroupName) values (1, 'HRM');
insert into EbcGroups (GroupId, GroupName) values (2, 'Workflow');
insert into EbcComponents (CompId, Description, ComponentTypeId, BaseTable, ComponentName, GroupId) values (1, 'Employee', 0, 'humres', 'humres', 1);
insert into EbcComponents (CompId, Description, ComponentTypeId, BaseTable, ComponentName, GroupId) values (2, 'Request', 0, 'Absences', 'Request', 2);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (1, 'res_id', 'Employee', 1);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (1, 'fullname', 'Name', 0);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (1, 'blocked', 'Blocked', 3);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (1, 'emp_stat', 'Status', 0);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (2, 'ID', 'Request', 5);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (2, 'Type', 'Type', 1);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (2, 'EmpID', 'Employee', 1);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (2, 'Description', 'Description', 0);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (2, 'FreeTextField_03', 'Project code', 0);
insert into EbcProps (CompId, PropName, Caption, PropTypeId) values (2, 'RequestComments', 'Comments', 0);

insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'M', 'Message', 1);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'O', 'BPA Platform (Orbis)', 2);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'S', 'Stored Procedure', 3);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'T', 'Tabel uitvoeren', 4);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'A', 'Access denied', 5);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'W', 'Easy WordMerge', 6);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'Action', 'N', 'n8n', 7);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageType', 'E', 'Error', 1);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageType', 'I', 'Information', 2);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageType', 'P', 'Pop-up', 3);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageTiming', 'D', 'Display', 1);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageTiming', 'S', 'On save', 2);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageFormat', 'T', 'Text', 1);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, SeqNr) values ('QuavaVanVerifications', 'MessageFormat', 'H', 'Html', 2);
