create table Hospital (MH_CODE varchar(10) primary key, MHC_DESC varchar(60));
create table Settings (CENTRALHOSPITAL char(1), CentralStore char(1));
create table Outlet (Ou_Code varchar(10) primary key, Ou_Desc varchar(60), Ouc_Mhcode varchar(10));
create table Nurstaton (Ns_Code varchar(10) primary key, Ns_Desc varchar(60), NSC_MHCODE varchar(10), Ns_Outlet varchar(10));
create table UserHospital (UserCode varchar(20), MH_CODE varchar(10));
create table UserRights (UserCode varchar(20), Module varchar(10), UniqueId varchar(30), MH_CODE varchar(10), "Add" boolean);
-- Prc_Type: 'Outlet' or 'NS'
create table MonthlyProcess (Prc_Code varchar(10), Prc_Type varchar(6), Prc_Mhcode varchar(10), Prc_OpenDate date, Prc_LastDate date, primary key (Prc_Code, Prc_Type));
create view ProcessDue as select *, coalesce(date_trunc('month', Prc_LastDate) + interval '1 month', date_trunc('month', Prc_OpenDate))::date as Prc_NextDate from MonthlyProcess;
-- Receipts are positive quantities, issues negative.
create table StockEntry (Se_Code varchar(10), Se_Type varchar(6), Se_Item varchar(20), Se_Date date, Se_Qty numeric, Se_Posted boolean);
create table MonthlyStock (Ms_Code varchar(10), Ms_Type varchar(6), Ms_Item varchar(20), Ms_Month date, Ms_Opening numeric, Ms_Received numeric, Ms_Issued numeric, Ms_Closing numeric);
