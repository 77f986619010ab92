-- The SQL Server stand-in's database: the T-SQL pieces that PostgreSQL lacks, then the ERP tables
-- that frmExportData reads, with only the columns it names.
create function isnull(anyelement, anyelement) returns anyelement as 'select coalesce($1, $2)' language sql;
-- T-SQL's + joins strings.
create operator + (leftarg = text, rightarg = text, function = textcat);
create domain datetime as timestamp;

create table item (code int, name varchar(100), trimname varchar(100), clqty decimal(18,2), Pack varchar(50),
  Pic varchar(50), Box int, ItCase int, unit varchar(20), Mrp decimal(18,2), Srate decimal(18,2), Flag varchar(5),
  status varchar(5), Margin decimal(18,2), minqty int, maxqty int, Substitute varchar(50), saltcode int,
  saltcode1 int, saltcode2 int, saltcode3 int, saltcode4 int, saltcode5 int, Strength varchar(50),
  Strength1 varchar(50), Strength2 varchar(50), Strength3 varchar(50), Strength4 varchar(50), Strength5 varchar(50),
  VAT decimal(18,2), Barcode varchar(50), compcode int, compname varchar(100), vdt datetime, sscm1 int, sscm2 int,
  FDisp varchar(5), location varchar(20));
create table company (code int, name varchar(100), CompGroup int);
create table CompanyGroup (code int, name varchar(100));
create table Salt (code int, name varchar(100));
create table rack (rack varchar(20), row varchar(20));
create table FIFO (itemc int, batch varchar(30), BQty decimal(18,2), Expiry varchar(10), mrp decimal(18,2),
  srate decimal(18,2));
create table acm (code int, altercode varchar(20), name varchar(100), address varchar(100), address1 varchar(100),
  address2 varchar(100), flag varchar(5), telephone varchar(30), telephone1 varchar(30), mobile varchar(30),
  Remarks varchar(100), DLNO varchar(30), LSTNO varchar(30), CSTNO varchar(30), TIN varchar(30), sman int, area int,
  route int, slcd varchar(5), branchcode varchar(10), dis decimal(18,2), CrLimitLock int, MaxInvAmt decimal(18,2),
  NOILimit int, crlimit decimal(18,2), OpDate datetime);
create table master (code int, name varchar(100), altercode varchar(20), slcd varchar(5));
create table acmextra (code int, CustCat int);
create table control (BranchCode varchar(10));
create table ModuleName (mCaption varchar(50), mValue varchar(100), Int1 int);
