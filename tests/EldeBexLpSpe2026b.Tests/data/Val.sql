-- Sample Val database rows (one statement a line): the plant special 90410 (高木植栽 H3.0m, scale 1.5)
-- with three saved breakdown lines and its Planttable rules (base lines, a misc rate, two conditions),
-- and the rules of kind 0499 (one condition each: A replace, B insert, C delete, D add, E multiply).
INSERT INTO Val904 (Code,Special,vName,vStand,vStand2,vQuite,vUnit,Zappi,OutLine,ReCode,UserCode,Reference,MakeDay,Search1,Search2,Search3,Message1,Message2,JPer) VALUES ('904001000150','90410','高木植栽','H3.0m','','10','本','0,0,0,0,0,0,0,0','','','','','','','','','','',0);
INSERT INTO Val904s (ValCode,ID,Code,Zappi,Quantity,OutLine) VALUES ('904001000150',1,'8100000001','',0.5,'');
INSERT INTO Val904s (ValCode,ID,Code,Zappi,Quantity,OutLine) VALUES ('904001000150',2,'1405000001','',10,'');
INSERT INTO Val904s (ValCode,ID,Code,Zappi,Quantity,OutLine) VALUES ('904001000150',3,'1405000002','',5,'');
INSERT INTO Planttable VALUES ('0410',1.5,0,'8100000001','0.5','1','');
INSERT INTO Planttable VALUES ('0410',1.5,1,'1405000001','10','','');
INSERT INTO Planttable VALUES ('0410',1.5,2,'5','3;0;2','','');
INSERT INTO Planttable VALUES ('0410',0,50,'支柱あり','','','');
INSERT INTO Planttable VALUES ('0410',1.5,50,'8100000002','0.2;2;2','','');
INSERT INTO Planttable VALUES ('0410',0,51,'客土','','','');
INSERT INTO Planttable VALUES ('0410',1.5,51,'1405000001','2;21;2','','');
INSERT INTO Planttable VALUES ('0499',1.5,0,'8100000001','1','','');
INSERT INTO Planttable VALUES ('0499',1.5,1,'8100000002','2','','');
INSERT INTO Planttable VALUES ('0499',1.5,2,'1405000001','3','','');
INSERT INTO Planttable VALUES ('0499',0,50,'A','','','');
INSERT INTO Planttable VALUES ('0499',0,51,'B','','','');
INSERT INTO Planttable VALUES ('0499',0,52,'C','','','');
INSERT INTO Planttable VALUES ('0499',0,53,'D','','','');
INSERT INTO Planttable VALUES ('0499',0,54,'E','','','');
INSERT INTO Planttable VALUES ('0499',1.5,50,'1405000002','4;1;3','','');
INSERT INTO Planttable VALUES ('0499',1.5,51,'8100000003','0.5;2;1','','');
INSERT INTO Planttable VALUES ('0499',1.5,52,'','0;3;2','','');
INSERT INTO Planttable VALUES ('0499',1.5,53,'','1.5;21;3','','');
INSERT INTO Planttable VALUES ('0499',1.5,54,'','1.3333;22;1','','');
INSERT INTO Version VALUES ('250401 sample');
