-- Val database: composite unit prices. Each code group has a pair Val### / Val###s (### = first
-- three characters of the code), and 904 is the group of the plant specials (9041x).
CREATE TABLE Val904 (
  Code TEXT(255), Special TEXT(255), vName TEXT(255), vStand TEXT(255), vStand2 TEXT(255),
  vQuite TEXT(255), vUnit TEXT(255), Zappi TEXT(255), OutLine TEXT(255), ReCode TEXT(255),
  UserCode TEXT(255), Reference TEXT(255), MakeDay TEXT(255), Search1 TEXT(255), Search2 TEXT(255),
  Search3 TEXT(255), Message1 TEXT(255), Message2 TEXT(255), JPer DOUBLE
);
CREATE TABLE Val904s (
  ValCode TEXT(255), ID INT, Code TEXT(255), Zappi TEXT(255), Quantity DOUBLE, Quantity2 DOUBLE, OutLine TEXT(255)
);
CREATE TABLE Planttable (
  Kind TEXT(4), HC DOUBLE, Col INT, Code TEXT(255), Number TEXT(255), Zappi TEXT(255), Disp TEXT(255)
);
CREATE TABLE Version (Comment TEXT(255));
