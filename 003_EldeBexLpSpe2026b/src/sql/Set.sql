-- Set database: saved settings (Type 1 = kept, 2 = temporary).
CREATE TABLE Setting (Type INT, Name TEXT(255), StrValue TEXT(255), NumValue DOUBLE);
