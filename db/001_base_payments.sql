-- 001 (pain.001 for the creditor payment proposal and for debtor refunds, pain.008 direct debits): the ERP
-- tables, columns and views these jobs read, in their plainest working form. Plain T-SQL types.
-- Tests and examples load their own rows. Also used by db/001_pain002_camt.sql and db/005_006_*.sql.

-- flags and codes
CREATE TABLE TBGMXGLOBAL (
  CODEKEY varchar(50) NOT NULL PRIMARY KEY,
  Inhalt varchar(max)
);

CREATE TABLE TBGMXCODE (
  CODEART varchar(10) NOT NULL,
  CODEKEY varchar(20) NOT NULL,
  FFTXT1 varchar(100),
  FFTXT2 varchar(100),
  PRIMARY KEY (CODEART, CODEKEY)
);

-- persons and their addresses by kind (MAIN, STE, ZUST, KONT, RECH, FAK, ...), for 001 and 005/006
CREATE TABLE TBADRPERSON (
  TbAdrPerson_ID int NOT NULL PRIMARY KEY,
  PersNr decimal(18,0),
  Anrede varchar(50),
  Name varchar(100),
  Vorname varchar(100),
  GEBDAT datetime,
  EBillAccountID varchar(50)
);

CREATE TABLE TBADRADRESS (
  TBADRADRESS_ID int NOT NULL PRIMARY KEY,
  Strasse varchar(100),
  HausNr varchar(10),
  HausNrZusatz varchar(10),
  Postfach varchar(50),
  PLZ varchar(10),
  Ort varchar(100),
  Land varchar(2),
  EMail varchar(100)
);

CREATE TABLE TBADRART (
  TBADRART_ID int NOT NULL PRIMARY KEY,
  TBADRPERSON_ID int NOT NULL,
  TBADRADRESS_ID int NOT NULL,
  ADRESSART varchar(10) NOT NULL,
  GUELTIGBIS datetime
);
GO
CREATE VIEW VWAdrPersonAdrAdressStrasseToday AS
  SELECT p.TbAdrPerson_ID, p.Vorname, p.Name, a.Strasse, a.HausNr, a.PLZ, a.Ort, a.Land AS Land_cd, b.ADRESSART AS AdressArt
  FROM TBADRPERSON p INNER JOIN TBADRART b ON b.TBADRPERSON_ID = p.TbAdrPerson_ID
  INNER JOIN TBADRADRESS a ON a.TBADRADRESS_ID = b.TBADRADRESS_ID
  WHERE b.GUELTIGBIS IS NULL OR b.GUELTIGBIS > GETDATE();
GO

-- paying accounts (SELECT * reads every column)
CREATE TABLE TbGmxZahlStellen (
  TbGmxZahlStellen_ID int NOT NULL PRIMARY KEY,
  ABSENDER1 varchar(50), ABSENDER2 varchar(50), ABSENDER3 varchar(50), ABSENDERORT varchar(50), ABSENDERPLZ varchar(10),
  AKTIVCODE bit NOT NULL DEFAULT 1,
  ANZSTELLENREF int,
  ARCHIV varchar(260),
  ART varchar(10),
  BANKPOST int,
  BClNr varchar(10),
  BEZ varchar(100),
  DateiName varchar(260),
  DEFAULTBELEGART varchar(10),
  DEFAULTWERT bit NOT NULL DEFAULT 0,
  DEVICE varchar(50),
  DTALAUFNR int,
  ESRCODE varchar(20),
  FAKTNRLEN int, FAKTNRPOS int,
  IBANKonto varchar(34),
  IDENT varchar(50),
  KABSENDER varchar(50),
  KAUFTRAGGEBER varchar(50),
  KONTONR varchar(34),
  KONTONRPOS int,
  LASTKONTO varchar(34),
  REFZEILE varchar(50),
  SCHULDREFNR varchar(50),
  TAXKONTO varchar(34),
  TBFIBKONTO_ID int, TbFibKonto_ID_Gut int, TbFibKonto_ID_Last int, TbFibKonto_ID_Scharnier int, TbFibKonto_ID_Tax int,
  TBFIBWRG_ID int,
  TbGmxSachgebiete_IDs varchar(100),
  TEILNR varchar(20), TEILNRBANK varchar(20),
  VADRESSE1 varchar(50), VADRESSE2 varchar(50), VADRESSE3 varchar(50), VADRESSE4 varchar(50),
  ZahlArt varchar(10),
  ZAHLST varchar(50),
  ZAHLST_CD varchar(10),
  BIC varchar(11),
  IBANKontoQR varchar(34)
);

-- financial accounting
CREATE TABLE TBFIBWRG (TBFIBWRG_ID int NOT NULL PRIMARY KEY, ISOCODE varchar(3));
CREATE TABLE TbFibKonto (TbFibKonto_ID int NOT NULL PRIMARY KEY, KontoNr varchar(20));
CREATE TABLE tbfibperiode (TBFIBPERIODE_ID int NOT NULL PRIMARY KEY);
CREATE TABLE TBFIBJAHR (TBFIBJAHR_ID int NOT NULL PRIMARY KEY, Jahr int, TbFibBuchhaltung_ID int);
CREATE TABLE TbFibPerJahr (TbFibPeriode_ID int NOT NULL, TbFibJahr_ID int NOT NULL);
CREATE TABLE TbFibSerie (TbFibSerie_ID int NOT NULL PRIMARY KEY, bez varchar(100), TBFIBPERIODE_ID int);

-- creditors: payment proposal
CREATE TABLE TBKRESETUP (TbFibBuchhaltung_ID int NOT NULL PRIMARY KEY, SortZahlvorschlag varchar(50));
CREATE TABLE TbKreKreditoren (TbKreKreditoren_ID int NOT NULL PRIMARY KEY, TbAdrPerson_Id int);

CREATE TABLE TbKrePosten (
  TbKrePosten_ID int NOT NULL PRIMARY KEY,
  TbKreKreditoren_ID int NOT NULL,
  BelegNrFak varchar(50),
  BelegNr int,
  BelegDatum datetime,
  Saldo decimal(18,2),
  Skonto decimal(18,2),
  SkontoVerfall datetime,
  EndVerfall datetime,
  ZWegArt_Cd varchar(1),
  Valuta datetime,
  Brutto decimal(18,2),
  Netto decimal(18,2),
  Soll decimal(18,2),
  Datentraeger varchar(10),
  TbFibSerie_ID_Zahl int,
  TbFibKonto_ID int,
  TbFibSerie_ID int,
  TBFIBWRG_ID int,
  Zahlungsbetrag decimal(18,2)
);

CREATE TABLE TbKrePostenZweg (
  TbKrePosten_ID int NOT NULL PRIMARY KEY,
  TransArt varchar(10),
  BClNr varchar(10),
  PcNr varchar(20),
  TlNr varchar(20),
  REFERENZNR varchar(50),
  ReferenzNrPz varchar(10),
  BankKtoNr varchar(34),
  IBAN varchar(34),
  BIC varchar(11),
  Beg_Adr1 varchar(70), Beg_Adr2 varchar(70), Beg_Adr3 varchar(70), Beg_Adr4 varchar(70),
  EndBeg_Adr1 varchar(70), EndBeg_Adr2 varchar(70), EndBeg_Adr3 varchar(70), EndBeg_Adr4 varchar(70),
  EndBegBankKtoNr varchar(34),
  Auf_Adr1 varchar(70), Auf_Adr2 varchar(70), Auf_Adr3 varchar(70), Auf_Adr4 varchar(70),
  Mitteilung1 varchar(70), Mitteilung2 varchar(70), Mitteilung3 varchar(70), Mitteilung4 varchar(70),
  ZahlungsInst1 varchar(70), ZahlungsInst2 varchar(70), ZahlungsInst3 varchar(70), ZahlungsInst4 varchar(70),
  EndBegOrt varchar(35),
  EndBegLand varchar(2)
);

CREATE TABLE TbKrePostenQrCode (
  TbKrePosten_ID int NOT NULL PRIMARY KEY,
  Name varchar(70),
  StrasseOrAdrLine1 varchar(70)
);

-- debtors: refunds and direct debits
CREATE TABLE TbDebDebitor (TbDebDebitor_ID int NOT NULL PRIMARY KEY, TBADRPERSON_ID int);

CREATE TABLE TbDebZahlVerb (
  TbDebZahlVerb_ID int NOT NULL PRIMARY KEY,
  TbDebDebitor_ID int NOT NULL,
  TbGmxSachgebiete_ID int,
  ZahlungAnVertreter bit,
  TbAdrPerson_ID_Vertreter int,
  Betreff varchar(100),
  KontoNr varchar(34),
  IBANKonto varchar(34),
  BIC varchar(11),
  BclNr varchar(10),
  Zahl_CD varchar(1),
  aktiv bit NOT NULL DEFAULT 1,
  BankPost int,
  LSVDDAnVertreter bit
);

CREATE TABLE TbDebPosten (
  TbDebPosten_ID int NOT NULL PRIMARY KEY,
  TbDebDebitor_ID_Adr int NOT NULL,
  TbGmxSachgebiete_ID int,
  Betreff varchar(100),
  FAKTDAT datetime,
  FAKTNR varchar(20),
  TbAdrPerson_ID_Versand int,
  TbDebZahlVerb_ID int,
  TbFakFaktSetup_ID int,
  STEUEROBJEKT int,
  STEUERPOSTEN bit,
  JAHR int,
  VALUTA datetime,
  SALDO decimal(18,2)
);

CREATE TABLE TbDebRueckZahlung (
  TbDebRueckZahlung_ID int NOT NULL PRIMARY KEY,
  AusfuehrDatum datetime,
  TbGmxZahlStellen_ID int NOT NULL
);

CREATE TABLE TbDebRueckZahlungDetail (
  TbDebRueckZahlungDetail_ID int NOT NULL PRIMARY KEY,
  TbDebRueckZahlung_ID int NOT NULL,
  TbDebPosten_ID int NOT NULL,
  Saldo decimal(18,2),
  Rueckzahlung decimal(18,2)
);

CREATE TABLE TbDebBADLSV (
  TbDebBADLSV_ID int NOT NULL PRIMARY KEY,
  TbDebPosten_ID int,
  TbGmxZahlStellen_ID int,
  FaelligkeitsDatum datetime,
  AuftragsNr varchar(20),
  TransLaufNr varchar(35),
  Betrag decimal(18,2),
  PostKontoNr varchar(34),
  Mitteilung1 varchar(70), Mitteilung2 varchar(70), Mitteilung3 varchar(70), Mitteilung4 varchar(70),
  RefZeileK varchar(27),
  TransArt varchar(10),
  RückWeisBuchGrund varchar(100),
  Status int,
  Name varchar(140),
  IbanKonto varchar(34),
  Preise decimal(18,2),
  ValutaDatum datetime,
  ESRKundenNr varchar(35),
  BuchDat datetime
);
