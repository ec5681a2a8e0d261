-- BDPdv<yyyyMMdd>: the register's backup of one day, read through its views.
CREATE TABLE PdvCta (aCon int, aFol int, aFec datetime, aSub decimal(18,4), a94 decimal(18,4), aIva decimal(18,4),
  aPro decimal(18,4), aCam decimal(18,4), aLoc varchar(1));
CREATE TABLE PdvPag (aPtr int, aFolTxt varchar(6), aFec datetime, aPlu varchar(5), aNomL varchar(30),
  aImp decimal(18,4), aPro decimal(18,4), aCon int);
CREATE TABLE PdvCdx (aPtr int, aFolTxt varchar(6), aFec datetime, aPlu varchar(5), aNomPluL varchar(30),
  aCan decimal(18,4), aUni decimal(18,4), aCve int, aTabIva varchar(1), aSku varchar(12));
CREATE VIEW vwCta AS SELECT * FROM PdvCta;
CREATE VIEW vwPag AS SELECT * FROM PdvPag;
CREATE VIEW vwCdx AS SELECT * FROM PdvCdx;
