-- RalnoNo (Easy WordMerge): definitions of document merges, their parts, groups and integrations,
-- with the codes that the definitions' statuses show.
create table RalnoNoDefs (ID uniqueidentifier not null primary key, HID int not null, Title nvarchar(100) not null, Description nvarchar(255) null,
  Status char(1) not null default 'D', SQLQuerySelect nvarchar(max) null, SQLQueryFrom nvarchar(max) null, SQLQueryWhere nvarchar(max) null, SQLQueryOrderBy nvarchar(max) null,
  TemplateDocumentID uniqueidentifier null, NewPagePerRecord bit not null default 0, RunInBackgroundJob bit not null default 0, SkipAttachments bit not null default 0,
  SkipPreview bit not null default 0, SkipResult bit not null default 0, Connection nvarchar(30) not null default 'Synergy', LastRun datetime null,
  SysCreated datetime null, SysModified datetime null);

create table RalnoNoDefColumns (ID uniqueidentifier not null default (newid()) primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), Alias nvarchar(128) not null,
  ColumnName nvarchar(max) null, DataType nvarchar(20) null, FormattingOptions char(1) null, BinaryType char(1) null, BinaryAction char(1) null,
  PreventDoubleSpacing bit not null default 0, IntegerType char(1) not null default 'V');

create table RalnoNoDefLists (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), Name nvarchar(100) not null, Description nvarchar(255) null,
  SQLQuerySelect nvarchar(max) null, SQLQueryFrom nvarchar(max) null, SQLQueryWhere nvarchar(max) null, SQLQueryOrderBy nvarchar(max) null,
  UseNoData bit not null default 0, Connection nvarchar(30) null);

create table RalnoNoDefListColumns (ID uniqueidentifier not null default (newid()) primary key, ListID uniqueidentifier not null references RalnoNoDefLists(ID), Alias nvarchar(128) not null,
  ColumnName nvarchar(max) null, DataType nvarchar(20) null, FormattingOptions char(1) null, BinaryType char(1) null, BinaryAction char(1) null,
  PreventDoubleSpacing bit not null default 0);

create table RalnoNoDefListSelection (ID uniqueidentifier not null primary key, ListID uniqueidentifier not null references RalnoNoDefLists(ID),
  DefColumnID uniqueidentifier not null references RalnoNoDefColumns(ID), ListColumnID uniqueidentifier not null references RalnoNoDefListColumns(ID));

create table RalnoNoDefSelection (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), DisplayOrder int not null default 0,
  Topic char(1) not null, Caption nvarchar(100) null, CaptionTermID int not null default 0, SelectionCriteria nvarchar(max) null, SelectionValues nvarchar(max) null,
  ColumnName nvarchar(max) null, Enabled bit not null default 1, LinkToSelectionID uniqueidentifier null references RalnoNoDefSelection(ID));

create table RalnoNoDefFormats (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), Format char(1) not null default '0',
  SaveDocument bit not null default 0, DocumentName nvarchar(255) null, DocumentSubject nvarchar(255) null, DocumentType int null,
  ProjectNr uniqueidentifier null references RalnoNoDefColumns(ID), Assortment uniqueidentifier null references RalnoNoDefColumns(ID), ItemCode uniqueidentifier null references RalnoNoDefColumns(ID),
  Associate uniqueidentifier null references RalnoNoDefColumns(ID), Contact uniqueidentifier null references RalnoNoDefColumns(ID), SecurityLevel uniqueidentifier null references RalnoNoDefColumns(ID),
  Resource uniqueidentifier null references RalnoNoDefColumns(ID), Opportunity uniqueidentifier null references RalnoNoDefColumns(ID),
  IsDefault bit not null default 0, DocumentTags nvarchar(max) null, Version nvarchar(30) null, Owner int null, OwnerType int null, OwnerTypeValue nvarchar(60) null);

create table RalnoNoDefCharts (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), ListID uniqueidentifier not null references RalnoNoDefLists(ID),
  Name nvarchar(100) not null, Description nvarchar(255) null, ChartType char(1) not null default 'C', LabelColumn nvarchar(128) null, ColorColumn nvarchar(128) null,
  MaxRows int not null default 0, Title nvarchar(255) null, ShowLegend bit not null default 1, LegendPosition char(1) null, ShowDataLabels bit not null default 0,
  DataLabelFormat nvarchar(60) null, CategoryAxisTitle nvarchar(100) null, ValueAxisTitle nvarchar(100) null, Width int not null default 432, Height int not null default 252);

create table RalnoNoDefChartSeries (ID uniqueidentifier not null primary key, ChartID uniqueidentifier not null references RalnoNoDefCharts(ID), ColumnAlias nvarchar(128) not null,
  Caption nvarchar(100) null, DisplayOrder int not null default 0, Color nvarchar(7) null);

create table RalnoNoDefSecRoles (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), RoleID int not null);
create table RalnoNoDefSecFuncs (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), FunctionID int not null);

create table RalnoNoDefActions (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), Title nvarchar(100) null, Description nvarchar(255) null,
  ActionOrder int not null default 0, Moment char(1) not null default 'S', Assembly nvarchar(100) not null, ClassName nvarchar(100) not null, Params nvarchar(max) null);

create table RalnoNoDefEmployeeFields (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), Level char(1) not null,
  ColumnName nvarchar(100) not null, DisplayName nvarchar(100) null, DisplayNameTermID int not null default 0, InUse bit not null default 0);

create table RalnoNoDefFixedAttachments (ID uniqueidentifier not null primary key, DefID uniqueidentifier not null references RalnoNoDefs(ID), DocumentID uniqueidentifier not null,
  AttachmentType char(1) not null default 'A', AttachmentMergeType char(1) not null default 'M', sysmodified datetime null);

create table RalnoNoGroups (ID uniqueidentifier not null primary key, HID int not null, Title nvarchar(100) not null, TitleTermID int not null default 0, Description nvarchar(255) null,
  DisplayOrder int not null default 0, Syscreated datetime null, Syscreator int null, Sysmodified datetime null, Sysmodifier int null, Sysguid uniqueidentifier not null default (newid()));

create table RalnoNoGroupDefs (ID uniqueidentifier not null primary key, GroupID uniqueidentifier not null references RalnoNoGroups(ID), DefID uniqueidentifier not null references RalnoNoDefs(ID),
  DisplayOrder int not null default 0);

create table RalnoNoASPXSupported (ID uniqueidentifier not null primary key, PageName nvarchar(100) not null);

create table RalnoNoIntegrationPages (ID uniqueidentifier not null primary key, PageID uniqueidentifier not null references RalnoNoASPXSupported(ID), Caption nvarchar(100) null,
  CaptionTermID int not null default 0, DisplayCriteria nvarchar(max) null, ButtonType char(1) not null default 'D', ShowAsButtons bit not null default 0,
  MyWorkflow bit not null default 0, SaveRequestFirst bit not null default 0, Active bit not null default 1, DisplayOrder int not null default 0);

create table RalnoNoIntegrationPageDefs (ID uniqueidentifier not null primary key, IntegrationID uniqueidentifier not null references RalnoNoIntegrationPages(ID),
  DefID uniqueidentifier not null references RalnoNoDefs(ID), DefColumnName nvarchar(128) null, DefColumnType char(1) null);

create table RalnoNoSearchMergeCache (ID uniqueidentifier not null primary key, [Select] nvarchar(max) null, [From] nvarchar(max) null, [Where] nvarchar(max) null,
  [OrderBy] nvarchar(max) null, [GroupBy] nvarchar(max) null);

insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('RalnoNoDefs', 'Status', 'D', 'Development', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('RalnoNoDefs', 'Status', 'T', 'Test', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('RalnoNoDefs', 'Status', 'R', 'Released', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('RalnoNoDefs', 'Status', 'A', 'Archived', 0);
