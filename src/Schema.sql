-- The shop database's tables, with the columns that FrmSync uses.
create table info (Dayenddate datetime);
create table acm (code int, name varchar(100), slcd varchar(10), altercode varchar(50), status varchar(1));
create table item (code int);
create table control (maxordno int);
create table porder (Ordno int, PorderNo varchar(50), odt datetime, Slcd varchar(10), Acno int, Itemc int, Qty float, Uid varchar(50), Tag varchar(1), Orderdt datetime, mTime varchar(20));
create table PorderCount (OrdNo int, Odt datetime, Acno int, SMan int, Tag varchar(1), Ordtype varchar(50), mTime varchar(20), CustOrdNo varchar(50), DayEndDate datetime, DownloadDate datetime);
