-- The sample's rows, run by the example into a fresh store (the data library makes the schema: stubs/ESData/Store.sql).
-- One user; the share-doc server's address (the relay, stubs/ShareDoc/ShareDoc.ini).
insert into ESUser(Id,Name,LoginName,IsDesigner) values(1,'Alice','alice',1);
insert into ESShareDocSetting(UseShareDoc,ShareDocServerUrl) values(1,'127.0.0.1:8790');
