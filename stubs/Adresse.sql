-- The Access table Adresse that 003 fills, in its plainest form. Here Adresse.mdb is an SQLite
-- file (see stubs/OleDb): sqlite3 Adresse.mdb < Adresse.sql
CREATE TABLE Adresse (
  ID TEXT(20),
  Firma TEXT(100),
  Anrede TEXT(20),
  VName TEXT(50),
  Name TEXT(50),
  Strasse TEXT(100),
  Land TEXT(50),
  Plz TEXT(10),
  Ort TEXT(50),
  Tel TEXT(50),
  Fax TEXT(50),
  Mobil TEXT(50),
  Email TEXT(100),
  Internet TEXT(100),
  Bereich TEXT(20)
);
