-- The store database: only the tables and columns that frmExportData.vb reads.
create table control (BranchCode varchar(20));
create table ModuleName (mCaption varchar(50), mValue varchar(100));
create table CompanyGroup (code int primary key, name varchar(100), status varchar(1), flag varchar(10));
create table company (code int primary key, name varchar(100), CompGroup int);
create table Salt (code int primary key, name varchar(100));
create table rack (rack varchar(20));
create table item (
    code int primary key, name varchar(100), pic varchar(20), mrp decimal(18, 2), clqty decimal(18, 3),
    compcode int, Saltcode int, saltcode1 int, saltcode2 int, saltcode3 int, saltcode4 int, saltcode5 int,
    location varchar(20), status varchar(1), flag varchar(10), vdt datetime, DefSaleOnMrpLess varchar(20));
