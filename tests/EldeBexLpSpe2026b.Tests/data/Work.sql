-- Sample work database rows: harbor level 2, prefecture 13.
INSERT INTO _Public VALUES (30,2);
INSERT INTO _CriBaseInd VALUES (0,1,13);
