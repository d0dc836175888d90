-- Stand-in for the host program's SQL Server database: the tables and columns that KMDInfExp and the example read.
create table VPIKMDInf (ID integer primary key, IDVPInvoicesMadeOut integer, IDGRCompany integer, Type text default '',
  RegNo text default '', SourceDocNo text default '', DocDate text, TotalAmount real, TaxRate text default '',
  AmountA real, AmountB real, TaxComment text default '');
create table GRCompany (ID integer primary key, Name text default '', RegNo text default '');
create table SAFOption (Category text default '', Name text default '', OptValue text default '');
create table SAFUserOption (IDUser integer default 0, Category text default '', Name text default '', OptValue text default '');
-- The VAT return document and its KMD rows.
create table VPInvoicesMadeOut (ID integer primary key, ReportType text default '');
create table KDRows (IDVPInvoicesMadeOut integer, u_xmlfieldname text default '', AmountBase real default 0, u_repdata text default '');
