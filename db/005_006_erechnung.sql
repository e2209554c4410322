-- 005/006 (e-bill invoices, registrations, cockpit): the ERP tables, columns and views these jobs
-- read and write, in their plainest working form. Plain T-SQL types. Tests and examples load their own rows.
-- The tables 001 uses too (globals, paying accounts, series, debtors, debtor items, persons, addresses and
-- address kinds) stand in db/001_base_payments.sql with these jobs' columns.

-- Geb: fee invoices (GebXmlCreator, cockpit)
CREATE TABLE TbEreEBillKonfiguration (
  TbEreEBillKonfiguration_ID int NOT NULL PRIMARY KEY,
  BillerID bigint,
  XML_Pfad_NG varchar(260),
  Log_Pfad_NG varchar(260),
  Aktiv bit NOT NULL DEFAULT 1
);

CREATE TABLE TbFakFaktSetup (
  TbFakFaktSetup_ID int NOT NULL PRIMARY KEY,
  Code varchar(20),
  BEZ varchar(100),
  BezStelle varchar(100),
  Adresse1 varchar(100),
  PLZOrt varchar(100),
  EMail varchar(100)
);

CREATE TABLE TbFakFakt (
  TbFakFakt_ID int NOT NULL PRIMARY KEY,
  TbFibSerie_ID int,
  TbFakFaktSetup_ID int,
  TbGMXZahlStellen_ID int,
  TbAdrPerson_ID_Adr int,
  TbAdrPerson_ID_Versand int,
  EBillAcountID varchar(50),
  FaktNr varchar(50),
  FaktDatum datetime,
  FaelligkeitsDatum datetime,
  VESRRefNr varchar(100),
  TeilnehmerNr varchar(20),
  StornoSerie_ID int,
  Base64 varchar(max)
);

CREATE TABLE TbFakFaktPos (
  TbFakFaktPos_ID int NOT NULL PRIMARY KEY,
  TbFakFakt_ID int NOT NULL,
  Zeile int,
  Zeilenart int,
  TarifNr varchar(20),
  Positionstext varchar(255),
  Menge decimal(18,4),
  Ansatz decimal(18,4),
  Betrag decimal(18,4),
  MwstBerechnungsart int,
  MWST_Ansatz decimal(18,4),
  MWST_Betrag decimal(18,4)
);

CREATE TABLE TbFakRechenart (
  TbFakRechenart_ID int NOT NULL PRIMARY KEY,
  BEZ varchar(50)
);

CREATE TABLE TbFakGrundtarif (
  TbFakGrundtarif_ID int NOT NULL PRIMARY KEY,
  TARIFNR varchar(20),
  TbFakRechenart_ID int
);

CREATE TABLE TbFakERechnungHistory (
  TbFakERechnungHistory_ID int IDENTITY(1,1) PRIMARY KEY,
  TbFakFakt_ID int NOT NULL,
  ErstellungsModul varchar(3),
  StatusIntern int,
  StatusPost varchar(20),
  ReasonCode varchar(10),
  ReasonText varchar(500),
  FehlerGelesen bit NOT NULL DEFAULT 0
);

CREATE TABLE TbFakERechnungProtokoll (
  TbFakERechnungProtokoll_ID int IDENTITY(1,1) PRIMARY KEY,
  TbFakFakt_ID int,
  Aktion varchar(255),
  Status varchar(20),
  Visum varchar(50),
  ErfDatum datetime,
  MutDatum datetime
);

CREATE TABLE TbFakERechnungProcessProtocol (
  TbFakERechnungProcessProtocol_ID int IDENTITY(1,1) PRIMARY KEY,
  BEZ varchar(500),
  Visum varchar(50),
  ErfDatum datetime,
  MutDatum datetime
);

CREATE TABLE TbEreAdrPersonEBillKonfiguration (
  TbAdrPerson_ID int NOT NULL,
  TbEreEBillKonfiguration_ID int NOT NULL,
  ErfDatum datetime,
  MutDatum datetime,
  Visum varchar(50),
  MutVisum varchar(50)
);

CREATE TABLE TbKatPersonPendentEBillAccount (
  TbKatPersonPendentEBillAccount_ID int IDENTITY(1,1) PRIMARY KEY,
  EBillAccountID varchar(50),
  Name varchar(100),
  Vorname varchar(100),
  Strasse varchar(100),
  HausNr varchar(100),
  PLZ varchar(10),
  Ort varchar(100),
  TelefonNr varchar(30),
  EMail varchar(100),
  Status varchar(2),
  TbEreEBillKonfiguration_ID int,
  Visum varchar(50),
  ErfDatum datetime,
  MutDatum datetime
);

-- Ste: tax invoices
CREATE TABLE TBDEBPOSTENPOS (
  TBDEBPOSTENPOS_ID int NOT NULL PRIMARY KEY,
  TBDEBPOSTEN_ID int NOT NULL,
  TRANSAKTIONSART_CD varchar(10),
  RefNr varchar(27)
);

CREATE TABLE TbSteSysSte (
  SysJahr int NOT NULL PRIMARY KEY,
  SysVesrKontoArt varchar(1),
  SysVesrTeilNr varchar(20),
  SysZaStCd varchar(20)
);

CREATE TABLE TbSteSubjekt (
  StSID int NOT NULL PRIMARY KEY,
  StSAdrID int
);

CREATE TABLE TbSteObjekt (
  StOID int NOT NULL PRIMARY KEY,
  StOStSID int
);

CREATE TABLE TbSysFSY (
  Shortname varchar(20) NOT NULL PRIMARY KEY
);

GO
-- postgresql (run as it is): the stored procedure sp_callgetstring(@sFunctions, @sRet OUTPUT), which the
-- stand-in calls as a function whose OUT column is the OUTPUT parameter. Input '0\PERSADRBLOSTEeBILL\\<person id>\<kinds>\\\'
-- (<kinds>: address kinds by preference, '_'-separated, e.g. STE_ZZST_ZUST_KONT_MAIN); answer the 8 CRLF-separated
-- lines title, name or company, first name, address line, PO box, PLZ, town, country of the first valid address.
CREATE FUNCTION sp_callgetstring(sFunctions text, OUT sRet text) LANGUAGE plpgsql AS $f$
DECLARE
  args text[] := string_to_array(sFunctions, E'\\');
  kind text;
BEGIN
  FOREACH kind IN ARRAY string_to_array(args[5], '_') LOOP
    SELECT concat_ws(E'\r\n', coalesce(p.Anrede, ''), coalesce(p.Name, ''), coalesce(p.Vorname, ''),
             trim(coalesce(a.Strasse, '') || ' ' || coalesce(a.HausNr, '') || coalesce(a.HausNrZusatz, '')),
             coalesce(a.Postfach, ''), coalesce(a.PLZ, ''), coalesce(a.Ort, ''), coalesce(a.Land, 'CH'))
      INTO sRet
      FROM TBADRPERSON p JOIN TBADRART b ON b.TBADRPERSON_ID = p.TBADRPERSON_ID JOIN TBADRADRESS a ON a.TBADRADRESS_ID = b.TBADRADRESS_ID
     WHERE p.TBADRPERSON_ID = args[4]::int AND upper(b.ADRESSART) = kind AND (b.GUELTIGBIS IS NULL OR b.GUELTIGBIS > localtimestamp)
     ORDER BY b.TBADRART_ID LIMIT 1;
    EXIT WHEN sRet IS NOT NULL;
  END LOOP;
END $f$;
