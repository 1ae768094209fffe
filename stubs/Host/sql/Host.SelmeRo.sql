-- The host's tables and columns that SelmeRo reads and writes: requests (Absences) with their free
-- fields, request tasks, documents with their files, the XML data of requests, contacts, the
-- host's licence row, and seed rows: a main type with the three request types that the settings
-- page offers (dossier, signer, error), a contact, and e-mail addresses of employee 2.

create table ExactLicense (CustomerID nvarchar(20) null, Name nvarchar(100) null, Number nvarchar(20) null);

insert into ExactLicense (CustomerID, Name, Number) values ('000001', 'Host Demo', '0000-0000');
insert into AbsenceMainTypes (ID, Description) values (30, 'E-signing');
insert into AbsenceTypes (ID, MainType, Description) values (301, 30, 'Sign dossier');
insert into AbsenceTypes (ID, MainType, Description) values (302, 30, 'Signer');
insert into AbsenceTypes (ID, MainType, Description, InitialStatus) values (303, 30, 'Sign error', 1);
insert into cicntp (cnt_id, FullName, cnt_email, cnt_f_mobile) values ('1', 'Carla Contact', 'carla@example.com', '+31 6 12345678');
update humres set email = 'ann.home@example.com', mail = 'ann@example.com', telnr_werk2 = '+31 6 87654321' where res_id = 2;

insert into RequestTypeFields values (301, 1, 'Description', 'Title', null, null);
insert into RequestTypeFields values (301, 2, 'StartDate', 'Send at', null, null);
insert into RequestTypeFields values (301, 3, 'DocID', 'Document', null, null);
insert into RequestTypeFields values (301, 4, 'FreeGuidField_01', 'Attachment terms and conditions', null, null);
insert into RequestTypeFields values (301, 5, 'FreeGuidField_02', 'Attachment 1', null, null);
insert into RequestTypeFields values (301, 6, 'FreeGuidField_03', 'Attachment 2', null, null);
insert into RequestTypeFields values (301, 7, 'FreeTextField_01', 'Subject', null, null);
insert into RequestTypeFields values (301, 8, 'RequestComments', 'Message', null, null);
insert into RequestTypeFields values (301, 9, 'FreeIntField_01', 'Order', '0', '0,Sequential;1,Parallel');
insert into RequestTypeFields values (301, 10, 'FreeIntField_02', 'Expires in', '2', '1,1;2,2;3,3;4,4;5,5;6,6;7,7;8,8;9,9');
insert into RequestTypeFields values (301, 11, 'FreeTextField_02', 'unit', '1', '0,Days;1,Weeks;2,Months');
insert into RequestTypeFields values (301, 12, 'FreeTextField_03', 'Re-direct after signing', null, null);
insert into RequestTypeFields values (301, 13, 'FreeIntField_05', 'Connection', null, null);
insert into RequestTypeFields values (301, 14, 'FreeBoolField_01', 'Ready to send', null, null);
insert into RequestTypeFields values (301, 15, 'FreeDateField_01', 'Extend term to', null, null);
insert into RequestTypeFields values (301, 16, 'FreeDateField_02', 'Extend term again to', null, null);
insert into RequestTypeFields values (301, 17, 'FreeTextField_15', 'Dossier ID', null, null);
insert into RequestTypeFields values (301, 18, 'FreeTextField_14', 'Last status', null, null);
insert into RequestTypeFields values (301, 19, 'FreeTextField_13', 'Last status detail', null, null);
insert into RequestTypeFields values (302, 1, 'RelatedRequestID', 'Dossier', null, null);
insert into RequestTypeFields values (302, 2, 'Description', 'Description', 'Ondertekenaar', null);
insert into RequestTypeFields values (302, 3, 'FreeIntField_05', 'Sign order', '1', null);
insert into RequestTypeFields values (302, 4, 'CustomerContactID', 'Contact', null, null);
insert into RequestTypeFields values (302, 5, 'EmployeeID', 'Resource', null, null);
insert into RequestTypeFields values (302, 6, 'FreeBoolField_05', 'Use business address', null, null);
insert into RequestTypeFields values (302, 7, 'FreeTextField_02', 'Name', null, null);
insert into RequestTypeFields values (302, 8, 'FreeTextField_03', 'E-mail', null, null);
insert into RequestTypeFields values (302, 9, 'FreeTextField_04', 'Mobile phone', null, null);
insert into RequestTypeFields values (302, 10, 'FreeIntField_01', 'Role', '0', '0,Signer;1,CC;2,DC;3,Approver');
insert into RequestTypeFields values (302, 11, 'FreeIntField_02', 'Authentication', '0', '0,Link in e-mail;1,SMS One-Time Password;2,iDIN');
insert into RequestTypeFields values (302, 12, 'FreeIntField_03', 'Language', '0', '0,Dutch;1,French;2,Polish;3,Spanish;4,English');
insert into RequestTypeFields values (302, 13, 'FreeTextField_05', 'Re-direct after signing', null, null);
insert into RequestTypeFields values (302, 14, 'FreeTextField_01', 'Subject', null, null);
insert into RequestTypeFields values (302, 15, 'RequestComments', 'Message', null, null);
insert into RequestTypeFields values (302, 16, 'FreeTextField_10', 'Signature', '1', '1,Yes;2,Signer places the fields');
insert into RequestTypeFields values (302, 17, 'FreeTextField_11', 'Initials', '1', '1,Yes;0,No');
insert into RequestTypeFields values (302, 18, 'FreeTextField_12', 'Sign date', '1', '1,Yes;0,No');
insert into RequestTypeFields values (302, 19, 'FreeTextField_13', 'Name of signer', '0', '1,Yes;0,No');
insert into RequestTypeFields values (302, 20, 'FreeBoolField_01', 'Request documents to upload', null, null);
insert into RequestTypeFields values (302, 21, 'FreeTextField_06', 'Accompanying text', null, null);
insert into RequestTypeFields values (302, 22, 'FreeTextField_07', 'Upload document 1', null, null);
insert into RequestTypeFields values (302, 23, 'FreeBoolField_02', 'Upload document 1 mandatory', null, null);
insert into RequestTypeFields values (302, 24, 'FreeTextField_08', 'Upload document 2', null, null);
insert into RequestTypeFields values (302, 25, 'FreeBoolField_03', 'Upload document 2 mandatory', null, null);
insert into RequestTypeFields values (302, 26, 'FreeTextField_09', 'Upload document 3', null, null);
insert into RequestTypeFields values (302, 27, 'FreeBoolField_04', 'Upload document 3 mandatory', null, null);
insert into RequestTypeFields values (302, 28, 'FreeTextField_15', 'Signee ID', null, null);
insert into RequestTypeFields values (302, 29, 'FreeTextField_14', 'Last status', null, null);
insert into Terms (ID, LanguageCode, Description) values (20004, 'EN', 'Action not allowed');
insert into Terms (ID, LanguageCode, Description) values (20005, 'EN', 'Missing');
insert into Terms (ID, LanguageCode, Description) values (8799, 'EN', 'Settings');
