-- Sample price books: two labour prices and a tree (積算資料, also in Woody), the tree's 建設物価
-- counterpart, and a tree only in Woody.
INSERT INTO Cri (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('8100000001','普通作業員','','人',20000,21000);
INSERT INTO Cri (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('8100000002','造園工','','人',24000,25000);
INSERT INTO Cri (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('1405000001','ケヤキ','H3.0m','本',15000,15500);
INSERT INTO Woody (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('1405000001','ケヤキ','H3.0m','本',15000,15500);
INSERT INTO Woody (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('1405000002','クスノキ','H2.5m','本',9000,9500);
INSERT INTO Cri_KB (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('140500000100001','けやき','H3.0m','本',17000,17500);
INSERT INTO Woody_KB (Code,cName,cStand,cUnit,Price1,Price2) VALUES ('140500000100001','けやき','H3.0m','本',17000,17500);
INSERT INTO Cri_Relation VALUES ('1405000001','140500000100001');
INSERT INTO Cri_City (Code,Price1) VALUES ('1405000001',14000);
INSERT INTO Cri_KB_City (Code,Price1) VALUES ('140500000100001',16000);
