-- A small Kingdee data file as SQLite: the Access tables that K3Std reads, under their Jet names,
-- with the account-set list SysAisMngr of a KAM file. Yes/No columns hold 1/0; amounts and rates
-- are REAL, since Jet divides as floating point.
--   sqlite3 demo.AIS < kingdee.sql; sqlite3 KdAisMng.KAM < kingdee.sql
-- then point SysAisMngr.FFullPath of the KAM at the data file.
CREATE TABLE SysAisMngr (FAisNo TEXT, FAisName TEXT, FAisYear INTEGER, FFullPath TEXT, fDeleted INTEGER);
INSERT INTO SysAisMngr VALUES ('001','演示账套',2020,'demo.AIS',0), ('002','旧账套',2019,'old.AIS',1);

CREATE TABLE GLPref (FCompany TEXT, FStartYear INTEGER, FStartPeriod INTEGER, FCurrYear INTEGER, FCurrPeriod INTEGER,
  FPeriodByMonth INTEGER, FPeriodsPerYear INTEGER, FDaysPerPeriod INTEGER);
INSERT INTO GLPref VALUES ('演示公司',2020,4,2020,6,1,12,0);

CREATE TABLE GLPeriod (fYear INTEGER, fPeriod INTEGER, fStartDate TEXT, fEndDate TEXT);
INSERT INTO GLPeriod WITH RECURSIVE p(n) AS (SELECT 1 UNION ALL SELECT n+1 FROM p WHERE n<12)
  SELECT 2020, n, date('2020-01-01','+'||(n-1)||' months'), date('2020-01-01','+'||n||' months','-1 day') FROM p;
INSERT INTO GLPeriod VALUES (2020,0,'2020-01-01','2020-01-01'), (2020,13,NULL,NULL), (2019,1,'2019-01-01','2019-01-31');

CREATE TABLE GLAcct (FAcctID TEXT, fAcctName TEXT, fGroup REAL, FDC TEXT, FMutiCls INTEGER, FCustomer INTEGER,
  FDepartment INTEGER, FEmployee INTEGER, fClsID INTEGER, FQtyAux INTEGER, FUnit TEXT, FRateAdj INTEGER, FForCy TEXT);
INSERT INTO GLAcct VALUES
 ('1001','库存现金',101,'D',0,0,0,0,0,0,'',0,'RMB'),
 ('1002','银行存款',102,'D',0,0,0,0,0,0,'',1,'*'),
 ('1122','应收账款',112,'D',1,1,1,0,0,0,'',0,'RMB'),
 ('1405','库存商品',140,'D',0,0,0,0,0,1,'件',0,'RMB'),
 ('2202','应付账款',220,'C',1,0,0,0,5,0,'',0,'RMB'),
 ('6001','主营业务收入',600,'C',0,0,0,0,0,0,'',0,'RMB');

CREATE TABLE GLCy (FCyID TEXT, FCyName TEXT);
INSERT INTO GLCy VALUES ('RMB','人民币'), ('USD','美元');

CREATE TABLE GLBal (FAcctID TEXT, FCyID TEXT, fPeriod INTEGER, fObjID TEXT, fClsID INTEGER, FBase INTEGER,
  FBegBal REAL, FDebit REAL, FCredit REAL, FYtdDebit REAL, FYtdCredit REAL);
INSERT INTO GLBal VALUES
 ('1001','RMB',1,'*',0,0,800,100,0,100,0),
 ('1001','RMB',4,'*',0,0,1000,300,100,900,400),
 ('1001','*',4,'*',0,0,1000,300,100,900,400),
 ('1001','*',5,'*',0,0,1200,0,0,900,400),
 ('1002','USD',1,'*',0,0,90,10,0,10,0),
 ('1002','USD',1,'*',0,1,630,70,0,70,0),
 ('1002','USD',4,'*',0,0,100,20,5,50,8),
 ('1002','USD',4,'*',0,1,700,140,35,350,56),
 ('1122','RMB',4,'C01',1,0,500,1000,0,1000,0),
 ('1122','RMB',4,'*',1,0,500,1000,0,1000,0),
 ('1122','RMB',4,'D01',2,0,500,1000,0,1000,0),
 ('1405','RMB',4,'*',0,0,2000,500,0,500,0),
 ('2202','RMB',4,'V01',5,0,800,0,500,0,500),
 ('2202','*',4,'*',0,0,800,0,500,0,500);

CREATE TABLE GLQtyBal (fAcctID TEXT, fPeriod INTEGER, fObjID TEXT, fClsID INTEGER, FBegQty REAL, FDebit REAL,
  FCredit REAL, FYtdDebit REAL, FYtdCredit REAL);
INSERT INTO GLQtyBal VALUES ('1405',1,'*',0,15,2,0,2,0), ('1405',4,'*',0,20,5,0,7,0);

CREATE TABLE GLObj (FClsID INTEGER, FObjID TEXT, FObjName TEXT, FParentID TEXT);
INSERT INTO GLObj VALUES (0,'*','',''), (1,'*','','*'), (1,'C01','客户甲','*'), (1,'C02','客户乙','C01'),
 (2,'D01','财务部','*'), (3,'E01','张三','*'), (3,'E02','李四','*'), (5,'V01','供应商甲','*');

CREATE TABLE GLCls (FClsID INTEGER, FClsName TEXT);
INSERT INTO GLCls VALUES (0,'无'), (1,'客户'), (2,'部门'), (3,'职员'), (5,'供应商');

CREATE TABLE GLVch (FDate TEXT, fPeriod INTEGER, FGroup TEXT, FNum INTEGER, FEntryID INTEGER, FAttachment INTEGER,
  FAcctID TEXT, FModule TEXT, FCustID TEXT, FDeptID TEXT, FEmplID TEXT, FClsID INTEGER, FObjID TEXT, FExp TEXT,
  FDebit REAL, FCredit REAL, FQty REAL, FPrice REAL, FPreparer TEXT, FCyID TEXT, FExchRate REAL, FFcyAmt REAL, FDeleted INTEGER);
INSERT INTO GLVch VALUES
 ('2020-04-05',4,'记',1,0,2,'1122','GL','C01','D01','',1,'C01','销售',1000,0,0,0,'张三','RMB',1,0,0),
 ('2020-04-05',4,'记',1,1,2,'6001','GL','','','',0,'*','销售',0,1000,0,0,'张三','RMB',1,0,0),
 ('2020-04-06',4,'记',2,0,0,'1405','IC','','','',0,'*','入库',500,0,5,100,'李四','RMB',1,0,0),
 ('2020-04-06',4,'记',2,1,0,'2202','IC','','','',5,'V01','入库',0,500,0,0,'李四','RMB',1,0,0),
 ('2020-04-07',4,'记',3,0,0,'1001','GL','','','',0,'*','作废',10,0,0,0,'李四','RMB',1,0,1);

CREATE TABLE ICItem (FItemID TEXT, fItemName TEXT, FAcctID TEXT, FModel TEXT, FUnit TEXT, FTrack INTEGER);
INSERT INTO ICItem VALUES ('I01','商品甲','1405','M1','件',0), ('I02','商品乙','1405','M2','件',5), ('I03','商品丙','1409','M3','件',9);

CREATE TABLE ICStock (FStockID INTEGER, FStockName TEXT);
INSERT INTO ICStock VALUES (0,'无'), (1,'一号仓');

CREATE TABLE ICVch (FPeriod INTEGER, FNum INTEGER, FType INTEGER, FNoteNum TEXT, FDate TEXT, FStockID INTEGER,
  FFromStockID INTEGER, FObjID TEXT, FClsID INTEGER, FExp TEXT, FPreparer TEXT);
INSERT INTO ICVch VALUES (4,1,10,'WIN001','2020-04-06',1,0,'V01',5,'采购入库','李四'),
 (4,2,-10,'XOUT001','2020-04-08',1,0,'C01',1,'销售出库','张三'),
 (4,3,10000,'WIN002','2020-04-09',1,0,'X99',5,'退货','李四');

CREATE TABLE ICVchEntry (FNum INTEGER, FPeriod INTEGER, FEntryID INTEGER, FItemID TEXT, FUnitCost REAL, FQty REAL,
  FAmount REAL, FPlannedCost REAL);
INSERT INTO ICVchEntry VALUES (1,4,1,'I01',100,5,500,90), (2,4,1,'I01',100,2,200,90), (3,4,1,'I02',50,1,50,40);

CREATE TABLE ICBal (FPeriod INTEGER, FItemID TEXT, FStockID INTEGER, FBegQty REAL, FBegBal REAL, FYtdReceive REAL,
  FYtdDebit REAL, FYtdSend REAL, FYtdCredit REAL, FReceive REAL, FDebit REAL, FSend REAL, FCredit REAL,
  FEndQty REAL, FEndBal REAL, FBegDiff REAL, FReceiveDiff REAL);
INSERT INTO ICBal VALUES (4,'I01',0,20,2000,5,500,2,200,5,500,2,200,23,2300,1,2),
 (4,'I01',1,20,2000,5,500,2,200,5,500,2,200,23,2300,1,2);

CREATE TABLE ICBill (FBillID INTEGER, fPeriod INTEGER, fDate TEXT, fType INTEGER, FInvoiceNoteNum TEXT, FCyID TEXT,
  FExchRate REAL, FVendorID TEXT, FVendorClsID INTEGER, FExp TEXT, FOldBillID INTEGER);
INSERT INTO ICBill VALUES (1,4,'2020-04-06',1,'FP001','RMB',1,'V01',5,'采购',0), (2,4,'2020-04-09',-10000,'FP002','RMB',1,'V01',5,'退货',1);

CREATE TABLE ICBillEntry (FBillID INTEGER, FEntryID INTEGER, FItemID TEXT, fQty REAL, FTaxPrice REAL, FAmount REAL,
  FTax REAL, FTaxRate REAL);
INSERT INTO ICBillEntry VALUES (1,1,'I01',5,117,500,85,1700), (2,1,'I02',1,58.5,50,8.5,1700);

CREATE TABLE ICInvoice (FInvoiceID INTEGER, fPeriod INTEGER, fDate TEXT, fType INTEGER, FInvoiceNoteNum TEXT, FCyID TEXT,
  FExchRate REAL, FCustID TEXT, FCustClsID INTEGER, FExp TEXT, FOldInvoiceID INTEGER);
INSERT INTO ICInvoice VALUES (1,4,'2020-04-08',1,'XS001','RMB',1,'C01',1,'销售',0);

CREATE TABLE ICInvoiceEntry (FInvoiceID INTEGER, FEntryID INTEGER, FItemID TEXT, fQty REAL, FTaxPrice REAL, FAmount REAL,
  FTax REAL, FTaxRate REAL);
INSERT INTO ICInvoiceEntry VALUES (1,1,'I01',2,234,400,68,1700);

CREATE TABLE PAItem (FItemID INTEGER, FItemName TEXT, FIsPayrollData INTEGER, FSNO INTEGER);
INSERT INTO PAItem VALUES (1,'基本工资',1,1), (2,'奖金',1,2), (3,'备注',0,3), (4,'临时',1,NULL);

CREATE TABLE PAData (FPeriod INTEGER, FEmpID TEXT, FItemID INTEGER, FData REAL);
INSERT INTO PAData VALUES (4,'E01',1,5000), (4,'E01',2,800), (4,'E01',3,1), (4,'E01',4,9), (4,'E02',1,4000);

CREATE TABLE GLEmp (FObjID TEXT, FClsID INTEGER, FEmpGroup INTEGER);
INSERT INTO GLEmp VALUES ('E01',3,1), ('E02',3,0);

CREATE TABLE GLEmpGroup (FEmpGroupID INTEGER, FEmpGroupName TEXT);
INSERT INTO GLEmpGroup VALUES (0,'无'), (1,'管理人员');

CREATE TABLE FAGroup (FGroupID INTEGER, FGroupName TEXT);
INSERT INTO FAGroup VALUES (1,'房屋'), (2,'设备');

CREATE TABLE FACard (FAssetID TEXT, FAssetName TEXT, FModel TEXT, FServiceDate TEXT, FAssetAcID TEXT, FDeprAcID TEXT, FDevalueAcID TEXT);
INSERT INTO FACard VALUES ('A01','办公楼','','2018-01-01','1601','1602','1603'), ('A02','电脑','X1','2019-06-01','1601','1602','1603');

CREATE TABLE FABal (FAssetID TEXT, fPeriod INTEGER, FGroupID INTEGER, FDeprMethod INTEGER, FLife INTEGER, FOrgVal REAL,
  FAccumDepr REAL, FSalvage REAL, FPeriods INTEGER, FAccumDevalue REAL, FDepr REAL);
INSERT INTO FABal VALUES ('A01',0,1,1,240,20000,5000,1000,60,0,0), ('A02',0,2,7,36,0,1000,0,10,100,0),
 ('A01',4,1,1,240,20000,5100,1000,61,0,100), ('A02',4,2,7,36,0,1150,0,11,100,150);
