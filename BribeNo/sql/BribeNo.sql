-- BribeNo's own tables: the host pages that EasyScript sections can be placed on, and the sections
-- (S section, T tab, J script, W widget) with their captions, roles, criteria and scripts.
create table BribeNoSupportedPages (ID uniqueidentifier not null primary key, Caption nvarchar(100) not null, CaptionID int null, CaptionSuffix nvarchar(100) null, CaptionSuffixID int null, IsMaintScreen bit not null default 0, PageType char(1) not null, ASPXPage nvarchar(100) not null, ContainsMonitor bit not null default 0, BusinessComponent nvarchar(100) null, KeyInputField nvarchar(100) null);

create table BribeNoSections (ID uniqueidentifier not null primary key, PageID uniqueidentifier not null, SectionType char(1) not null, Caption nvarchar(100) not null, CaptionID int null, CaptionXML nvarchar(max) null, ShowCaption bit null, Enabled bit null, Description nvarchar(255) null, RoleIDs nvarchar(max) null, CategoryID uniqueidentifier null, ParentSectionID uniqueidentifier null, DisplayOrder int null, FullRow bit null, Script nvarchar(max) null, Connection nvarchar(30) null, IsSqlCriteria bit null, Criteria nvarchar(max) null, SysCreated datetime null, SysModified datetime null);

-- The host pages (page types: E edit, V view, S search, W workspace).
insert into BribeNoSupportedPages (ID, Caption, CaptionID, IsMaintScreen, PageType, ASPXPage, ContainsMonitor, BusinessComponent, KeyInputField) values ('6f1d3c2a-0b1e-4c55-9a01-000000000001', 'Request', 0, 1, 'E', 'WflRequest.aspx', 0, 'Request', 'RequestID');
insert into BribeNoSupportedPages (ID, Caption, CaptionID, IsMaintScreen, PageType, ASPXPage, ContainsMonitor, BusinessComponent, KeyInputField) values ('6f1d3c2a-0b1e-4c55-9a01-000000000002', 'Easy List', 0, 0, 'V', 'AlreTorList.aspx', 0, null, 'ID');
insert into BribeNoSupportedPages (ID, Caption, CaptionID, IsMaintScreen, PageType, ASPXPage, ContainsMonitor, BusinessComponent, KeyInputField) values ('6f1d3c2a-0b1e-4c55-9a01-000000000003', 'Employee', 0, 0, 'V', 'HRMResourceCard.aspx', 1, 'humres', 'ID');
insert into BribeNoSupportedPages (ID, Caption, CaptionID, IsMaintScreen, PageType, ASPXPage, ContainsMonitor, BusinessComponent, KeyInputField) values ('6f1d3c2a-0b1e-4c55-9a01-000000000004', 'People', 0, 0, 'S', 'HRMResourceSearch.aspx', 0, null, null);
insert into BribeNoSupportedPages (ID, Caption, CaptionID, IsMaintScreen, PageType, ASPXPage, ContainsMonitor, BusinessComponent, KeyInputField) values ('6f1d3c2a-0b1e-4c55-9a01-000000000005', 'Dashboard', 0, 0, 'W', 'Dashboard.aspx', 0, null, null);

insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('BribeNoSections', 'SectionType', 'S', 'Section', 11133);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('BribeNoSections', 'SectionType', 'T', 'Tab', 15938);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('BribeNoSections', 'SectionType', 'J', 'Script', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('BribeNoSections', 'SectionType', 'W', 'Widget', 42207);
