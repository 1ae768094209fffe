-- GarlaTor's own tables: categories shared by the products, top-menu messages, and the term table.
create table GarlaTorCategories (ID uniqueidentifier not null primary key, Description nvarchar(100) not null, SysCreated datetime null, SysModified datetime null);

create table GarlaTorMessages (ID int identity(1,1) primary key, Description nvarchar(100) not null, Message nvarchar(max) null, Active bit not null default 0, StartDate datetime not null, EndDate datetime not null, SysCreated datetime null, SysModified datetime null);

create table GarlaTorExactTerms (ID int not null, LanguageCode nvarchar(2) not null, Description nvarchar(255) null, Source char(1) not null);

insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaTorExactTerms', 'Source', 'D', 'Standard', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaTorExactTerms', 'Source', 'C', 'Customized', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaTorExactTerms', 'Source', 'S', 'Custom solution', 0);
insert into DDTests (TableName, FieldName, DatabaseChar, Description, TermID) values ('GarlaTorExactTerms', 'Source', 'R', 'Request field', 0);
