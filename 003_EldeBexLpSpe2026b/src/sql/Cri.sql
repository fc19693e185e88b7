-- Cri database: the price books. 積算資料 (Cri, Woody: 10-character codes) and 建設物価
-- (Cri_KB, Woody_KB: 15-character codes), their code relation, city prices and code ranges.
CREATE TABLE Cri (Code TEXT(10), cName TEXT(255), cStand TEXT(255), cUnit TEXT(255),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY, ChangeCode TEXT(255));
CREATE TABLE Cri_KB (Code TEXT(15), cName TEXT(255), cStand TEXT(255), cUnit TEXT(255),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY, ChangeCode TEXT(255));
CREATE TABLE Woody (Code TEXT(10), cName TEXT(255), cStand TEXT(255), cUnit TEXT(255),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY, HC DOUBLE);
CREATE TABLE Woody_KB (Code TEXT(15), cName TEXT(255), cStand TEXT(255), cUnit TEXT(255),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY, HC DOUBLE);
CREATE TABLE Cri_Relation (CodeS TEXT(10), CodeK TEXT(15));
CREATE TABLE Cri_City (Code TEXT(10),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY);
CREATE TABLE Cri_KB_City (Code TEXT(15),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY);
-- A code belongs to the range StrtCode <= code < EndCode.
CREATE TABLE Cri_Ind (ID INT, StrtCode TEXT(15), EndCode TEXT(15));
-- The price columns come last: their count is read from the last column's name.
CREATE TABLE Cri_Base_Ind (Code TEXT(10),
  Price1 CURRENCY, Price2 CURRENCY, Price3 CURRENCY, Price4 CURRENCY, Price5 CURRENCY, Price6 CURRENCY, Price7 CURRENCY, Price8 CURRENCY, Price9 CURRENCY, Price10 CURRENCY);
