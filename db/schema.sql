-- The tables and columns the module reads, in their plainest form (MariaDB).
-- The year-tagged tables of FindWMSEntries are created with an empty year tag.
drop table if exists adsetup, adcompany, adbranches, adusers, adyears, admenu, adcompmodules, aduserauth;
drop table if exists glmast, wmstran, glaccts, icitems, icitembrands;

create table adsetup (brancode varchar(10), componentpath varchar(255), cashcode varchar(20), bankcode varchar(20),
  CommCode varchar(20), FTP_HostName_Docs varchar(100), FTP_UserName_Docs varchar(50), FTP_Password_Docs varchar(50),
  Web_URL_Docs varchar(255), FTP_HostName_items varchar(100), FTP_UserName_items varchar(50),
  FTP_Password_items varchar(50), Web_URL_Items varchar(255));
create table adcompany (compcode varchar(10), compid varchar(20), compname varchar(100));
create table adbranches (brancode varchar(10), brandesc varchar(100));
create table adusers (userid varchar(20), userpwd varchar(50), username varchar(100), usertype varchar(1),
  DefaultModule varchar(10), ReportDays int, edtdatealow int, reportLimitDays int, dashboardalow int, restrictedaccts int);
create table adyears (yearid varchar(10), yearfrom date, yearto date, yeartag varchar(10));
create table admenu (moduleid varchar(10), menuid int, menulevel int, menudesc varchar(100), iconno int, submenu int,
  notshow int, dllname varchar(100), formtype varchar(1), formname varchar(100), formpara varchar(50), iscancel int);
create table adcompmodules (moduleid varchar(10));
create table aduserauth (userid varchar(20), menuid int, alowview int, alowadd int, alowedt int, alowdel int,
  alowprnt int, alowchck int);

create table glmast (vochtype varchar(10), vochno varchar(20), vochdate datetime, corrcode varchar(20),
  PrtyName varchar(100), refno varchar(50), brancode int);
create table wmstran (vochtype varchar(10), vochno varchar(20), brancode int, tranno int, itemcode varchar(20),
  qty decimal(18,3), rate decimal(18,2), amount decimal(18,2), discamnt decimal(18,2), staxamnt decimal(18,2),
  netamnt decimal(18,2));
create table glaccts (acctcode varchar(20), acctdesc varchar(100), brancode int);
create table icitems (itemcode varchar(20), itemdesc varchar(100), brandcode varchar(20));
create table icitembrands (brandcode varchar(20), branddesc varchar(100));
