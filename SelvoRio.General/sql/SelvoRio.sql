-- SelvoRio's own tables: the bulk actions of a list (EasyList) with the values of their stored
-- procedure's parameters, and the list's totals (aggregated columns, grand total and subtotal levels).
-- A list is a request (Absences) of the request type in setting AlreTorListRequestType.
create table AlreTorListActions (ID uniqueidentifier not null primary key, EasyListID uniqueidentifier not null, SortOrder int null, Caption nvarchar(100) null, CaptionID int null, CaptionSuffix nvarchar(100) null, CaptionSuffixID int null, Enabled bit null, RoleIDs nvarchar(255) null, StoredProcedure nvarchar(255) null, ExecuteTable1 nvarchar(128) null, ExecuteTable2 nvarchar(128) null, ExecuteTable3 nvarchar(128) null, ExecuteTable4 nvarchar(128) null, ExecuteTable5 nvarchar(128) null, ConfirmText nvarchar(255) null, ConfirmTermID int null, ResultMessage nvarchar(255) null, ShowErrors bit null);

create table AlreTorListActionParams (ID uniqueidentifier not null primary key, ActionID uniqueidentifier not null, SortOrder int null, ParamName nvarchar(128) null, Value nvarchar(4000) null);

create table AlreTorListTotalColumns (ID uniqueidentifier not null primary key, EasyListID uniqueidentifier not null, ColumnNr int null, Aggregate nvarchar(10) null, IncludeNulls bit null, Decimals int null);

create table AlreTorListTotalGroups (ID uniqueidentifier not null primary key, EasyListID uniqueidentifier not null, Level int null, ColumnNr int null, Caption nvarchar(100) null, CaptionID int null, ShowCount bit null);

-- The request type that holds the lists, with the statuses of a request.
insert into AbsenceMainTypes (ID, Description, DescriptionTermID) values (9300, 'Easy', 0);
insert into AbsenceTypes (ID, MainType, Description, DescriptionTermID, Active) values (9300, 9300, 'Easy List', 0, 1);
insert into RequestTypeStatus (AbsenceTypesID, StatusID, Description, DescriptionTermID, OrderID) values (9300, 0, 'Open', 0, 0);
insert into RequestTypeStatus (AbsenceTypesID, StatusID, Description, DescriptionTermID, OrderID) values (9300, 1, 'Approved', 0, 1);
insert into RequestTypeStatus (AbsenceTypesID, StatusID, Description, DescriptionTermID, OrderID) values (9300, 2, 'Rejected', 0, 2);
insert into RequestTypeStatus (AbsenceTypesID, StatusID, Description, DescriptionTermID, OrderID) values (9300, 4, 'Realized', 0, 3);
insert into RequestTypeStatus (AbsenceTypesID, StatusID, Description, DescriptionTermID, OrderID) values (9300, 3, 'Processed', 0, 4);
