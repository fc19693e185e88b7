-- Work database: PdfStreamHead, the rows the Xls (002) and PDF (004) converters write,
-- _Public and _CriBaseInd, which part 003 reads.
CREATE TABLE PdfStreamHead (
  ReportId INT, ReportNo INT, LineNo INT, PageNo INT, Musi INT, BodyDelimiter INT,
  Level0 TEXT(255), Level1 TEXT(255), Level2 TEXT(255), Level3 TEXT(255),
  hName TEXT(255), hStand TEXT(255), hUnit TEXT(255),
  Quantity1 CURRENCY, Quantity2 CURRENCY, Price1 CURRENCY, Price2 CURRENCY, Total1 CURRENCY, Total2 CURRENCY,
  UserCode INT, UserCodeType INT, Outline1 TEXT(255), KanriCode TEXT(255),
  Temp1 MEMO, Temp2 MEMO, Temp3 MEMO, Temp4 MEMO, Temp5 MEMO, Temp6 MEMO, Temp7 MEMO, Temp8 MEMO,
  Temp9 MEMO, Temp10 MEMO, Temp11 MEMO, Temp12 MEMO, Temp13 MEMO, Temp14 MEMO, Temp15 MEMO, Temp16 MEMO,
  IsPackage INT
);
CREATE TABLE _Public (ID INT, Result DOUBLE);
CREATE TABLE _CriBaseInd (Kind INT, Used INT, PrefId INT);
