-- The sample's rows, run by the example into a fresh store (the data library makes the schema: stubs/ESData/Store.sql).
-- Users 1 (alice, login.json) and 2 (bob, bob.json); template RT1 "Order", its workbook files/order.xlsx naming its fields _ESF<id>:
--   T1 OrderHead (simple): OrderNo B2, Customer B3, OrderDate B4, Phone B5
--   T2 OrderItems (by row, rows 8-9 and down): Item A, Qty B, Price C
--   T3 Monthly (by column, F2:G3 and rightward): Month row 2, Value row 3
--   T4 OrderMore (simple): Region J2 (standard tree Regions), Related order J3 (a link to a case of RT1),
--      Salesman J4 (kept by "copy as new case"), Photo J5 (a picture), Barcode J6 (a QR code of OrderNo|Customer)
-- a query rule (typing a customer fills in the phone), an update rule (records the order's sale), a procedure
-- (a customer's sales), the product's own tables Customers and Sales, one saved case (RC1, its rows in the store's
-- T1 to T4, with the work item WI1), the template id counter, RT1's print format (empty) and print limit (2),
-- alice's shortcut to RT1, bob's values-only paste, RT1's operation group Phone, the Word report OrderLetter, and the
-- share-doc server's address (stubs/ShareDoc/ShareDoc.ini).
insert into ESUser(Id,Name,LoginName,IsDesigner) values(1,'Alice','alice',1),(2,'Bob','bob',0);
insert into cTmp(RtId,Name,RtName,Css) values('RT1','Order','Order','<WebContent/>');
insert into cTmpProp(RtId,ProtectPwd,ProtectType,MaxPrintTimes) values('RT1','',0,2);
insert into cUserTmpAcl(UserId,RtId,[create],export,print,saveLocal,deleteDetail) values(1,'RT1',1,1,1,1,1),(2,'RT1',1,1,1,1,1);
insert into ESRtTable(Id,RtId,Name,Style,SheetId,Rf,Cf,Rt,Ct,ExtDownward,ExtRightward) values
  (1,'RT1','OrderHead',1,1,2,2,5,2,0,0),(2,'RT1','OrderItems',2,1,8,1,9,3,1,0),(3,'RT1','Monthly',3,1,2,6,3,7,0,1),(4,'RT1','OrderMore',1,1,2,10,6,10,0,0);
insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values
  (1,1,'OrderNo',1,1,2,2,2,2),(2,1,'Customer',1,1,3,2,3,2),(3,1,'OrderDate',3,1,4,2,4,2),(4,1,'Phone',1,1,5,2,5,2),
  (5,2,'Item',1,1,8,1,9,1),(6,2,'Qty',2,1,8,2,9,2),(7,2,'Price',2,1,8,3,9,3),
  (8,3,'Month',1,1,2,6,2,7),(9,3,'Value',2,1,3,6,3,7),(13,4,'Photo',4,1,5,10,5,10);
insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct,StdType,StdId,StdName) values(10,4,'Region',1,1,2,10,2,10,5,1,'Regions');
insert into ESStdTree(Id,Name) values(1,'Regions');
insert into ESStdTreeItem(TreeId,Id,Name) values(1,1,'North'),(1,2,'South'),(1,3,'East');
insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct,LinkType) values(11,4,'Related',1,1,3,10,3,10,1);
insert into ESRtFldLink(RtfId,LinkRtId,LinkRtName) values(11,'RT1','Order');
insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct,NoClear) values(12,4,'Salesman',1,1,4,10,4,10,1);
insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct,StdType,StdId,Is2dBarcode) values(14,4,'Barcode',4,1,6,10,6,10,11,1,1);
insert into ESStd2dBarCode(Id,Name,CodeType,SplitChars) values(1,'OrderCode',1,'|');
insert into ESRtFldStd(RtfId,StdId,UseTypeOf2dBarcode) values(14,1,2);
insert into ESRtFldStdBind(RtfId,BindRtfId,no) values(14,1,1),(14,2,2);
insert into es_file(no,kk,kind,name,path) values('tmp_RT1','RT1','tmp','order.xlsx','order.xlsx');

create table Customers(Name primary key,Phone);
insert into Customers values('Acme','555-0100'),('Globex','555-0199');
create table Sales(OrderNo,Customer,Amount);
insert into cRule(RuleId,RuleName,RuleKind,RtId,SuperRuleType,Op,AppOrder,Spec,DestTabLocalName,OrientPartn) values
  (1,'CustomerPhone','qry','RT1',1,'1,6',1,'select (select Phone from Customers where Name=T1.F2) as F4 from T1 where T1.kk=@kk','T1','F4');
insert into ES_RuleRel_Rtfs(ruleId,rtfId) values(1,2);
insert into cRule(RuleId,RuleName,RuleKind,RtId,Spec) values
  (2,'RecordSale','upd','RT1','insert into Sales(OrderNo,Customer,Amount) select F1,F2,(select sum(F6*F7) from T2 where kk=@kk) from T1 where kk=@kk');
insert into es_proc(name,sql) values('CustomerSales','select sum(Amount) from Sales where Customer=?');

insert into es_case(kk,rtId,userId,wiId) values('RC1','RT1',1,'WI1');
insert into es_sysid(kind,lastId) values(2,1),(3,1);
create table T1(kk,rn,cn,mark,F1,F2,F3,F4);
insert into T1 values('RC1',null,null,null,'A-000','Globex','2024-04-30 0:0:0','555-0199');
create table T2(kk,rn,cn,mark,F5,F6,F7);
insert into T2 values('RC1',1,null,null,'Paper',10,0.5);
create table T3(kk,rn,cn,mark,F8,F9);
insert into T3 values('RC1',1,null,null,'Jan',10),('RC1',2,null,null,'Mar',30);
create table T4(kk,rn,cn,mark,F10,F11,F12,F13,F14);
insert into T4 values('RC1',null,null,null,'North','','Dana',null,null);
insert into Sales values('A-000','Globex',5);

insert into CESType_UserOption(UserId,ShortCuts) values(1,'RT1');
insert into CESType_UserOption(UserId,Security) values(2,1);
insert into cTmpOpGroup(Id,RtId,TId,Name,Ops) values(1,'RT1',0,'Phone','CustomerPhone');
insert into ESTmpWord(Id,Name) values(1,'OrderLetter');

insert into ESShareDocSetting(UseShareDoc,ShareDocServerUrl) values(1,'127.0.0.1:8790');
