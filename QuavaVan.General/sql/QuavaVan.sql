-- QuavaVan (Easy Verify): the rules (verifications), the host pages and components that they serve,
-- which props a rule may test as changed or as their previous value, and the procedure that makes
-- a work table (_AlreTor_<Component>) for the rules that change records through their rows.
create table QuavaVanVerifications (
  ID uniqueidentifier not null primary key,
  Description nvarchar(255) not null,
  Remarks nvarchar(max) null,
  CategoryID uniqueidentifier null,
  PageID uniqueidentifier not null,
  Active bit not null default 0,
  SortOrder int not null default 0,
  Criteria nvarchar(max) null,
  Message nvarchar(max) null,
  MessageType char(1) not null default 'I',
  MessageTiming char(1) not null default 'D',
  MessageFormat char(1) not null default 'T',
  Action char(1) not null default 'M',
  ActionData nvarchar(max) null,
  ExecuteTable nvarchar(max) null,
  Connection nvarchar(30) not null default 'Synergy',
  SysCreated datetime null,
  SysModified datetime null
);

create table QuavaVanPages (
  ID uniqueidentifier not null primary key,
  TableName nvarchar(128) null,
  KeyColumn nvarchar(128) null,
  KeyInputField nvarchar(128) null,
  BusinessComponent nvarchar(128) not null,
  BCDataSource nvarchar(128) null,
  BCErrorMessages nvarchar(128) null,
  CardID nvarchar(128) null,
  Caption nvarchar(100) null,
  CaptionID int not null default 0,
  CaptionSuffix nvarchar(100) null,
  CaptionSuffixID int null,
  ASPXPage nvarchar(128) not null,
  IsMaintScreen bit not null default 0,
  IsHidden bit not null default 0
);

create table QuavaVanPropertiesChanged (BusinessComponent nvarchar(128) not null, PropName nvarchar(128) not null);
create table QuavaVanPreviousValues (BusinessComponent nvarchar(128) not null, PropName nvarchar(128) not null);

-- The host pages that rules serve: the HR resource card (shown), and the request card (shown and saved).
insert into QuavaVanPages (ID, TableName, KeyColumn, KeyInputField, BusinessComponent, BCDataSource, BCErrorMessages, CardID, Caption, CaptionID, ASPXPage, IsMaintScreen, IsHidden)
  values ('6f0b3c52-1d4e-4c1a-9a43-1b5e0d7c2a01', 'humres', 'res_id', 'ID', 'humres', null, null, null, 'Employee', 0, 'HRMResourceCard.aspx', 0, 0);
insert into QuavaVanPages (ID, TableName, KeyColumn, KeyInputField, BusinessComponent, BCDataSource, BCErrorMessages, CardID, Caption, CaptionID, ASPXPage, IsMaintScreen, IsHidden)
  values ('6f0b3c52-1d4e-4c1a-9a43-1b5e0d7c2a02', 'Absences', 'ID', 'ID', 'Request', 'bc', 'errMsg', 'Card', 'Request', 0, 'WflRequest.aspx', 1, 0);
insert into QuavaVanPropertiesChanged (BusinessComponent, PropName) values ('Request', 'Description');
insert into QuavaVanPropertiesChanged (BusinessComponent, PropName) values ('Request', 'RequestComments');
insert into QuavaVanPreviousValues (BusinessComponent, PropName) values ('Request', 'Description');
insert into QuavaVanPreviousValues (BusinessComponent, PropName) values ('Request', 'RequestComments');
GO

-- Makes the work table _AlreTor_<Component>: a column for each prop of the component, and the 13
-- columns that say what to do with a row (ExecuteTableHelper). Its result: the table's name.
create procedure dbo.spQuavaVan_CreateTable @Component nvarchar(128) as
begin
  declare @table nvarchar(128) = concat('_AlreTor_', @Component);
  declare @columns nvarchar(max);
  select @columns = string_agg(concat(quotename(p.PropName), ' ',
      case t.BasicTypeId when 1 then 'int' when 2 then 'float' when 3 then 'bit' when 4 then 'datetime' when 5 then 'uniqueidentifier' when 6 then 'varbinary(max)' else 'nvarchar(max)' end, ' null, '), '')
    from EbcComponents c inner join EbcProps p on p.CompId = c.CompId inner join EbcPropTypes pt on pt.PropTypeId = p.PropTypeId inner join EbcBasicTypes t on t.BasicTypeId = pt.BasicTypeId
    where c.ComponentName = @Component;
  exec (concat('create table ', quotename(@table), ' (', @columns,
    '[_ID] uniqueidentifier not null primary key default (newid()), [_BCAction] int not null default 0, ',
    '[_BCComponent] nvarchar(128) not null default ''', replace(@Component, '''', ''''''), ''', [_Status] int not null default 0, ',
    '[_AddNewProps] nvarchar(max) null, [_SkipNulls] bit not null default 0, [_SkipAllNulls] bit not null default 0, [_UpdateColumns] nvarchar(max) null, ',
    '[_SysCreated] datetime not null default (getdate()), [_SysModified] datetime null, [_Session] uniqueidentifier null, ',
    '[_ErrorMessage] nvarchar(max) null, [_SortOrder] int not null default 0)'));
  select @table as TableName, @Component as Component;
end
GO
