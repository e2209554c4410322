-- 001 (pain.002 status import, camt.054 import of LSV/CH-DD returns and ESR/QR credits): the ERP tables these
-- jobs read and write, in their plainest working form. Plain T-SQL types. TbDebBADLSV (the columns of the
-- LSV temp table) and TBGMXGLOBAL are in db/001_base_payments.sql. Tests and examples load their own rows.

-- pain.002: one head row per status file (the file itself as blob), one row per transaction status
CREATE TABLE TbGmxPain2Kopf (
  TbGmxPain2Kopf_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  DokumentName varchar(260),
  MessageId varchar(35),
  Erfassungsdatum datetime,
  Validationsportal varchar(140),
  ValidationsId varchar(35),
  OrgnMsgId varchar(50),  -- echoes the MsgId of 001's own pain.001 (39 characters)
  OrgnMsgNmId varchar(35),
  ValidationStatus varchar(10),
  ErfDatum datetime,
  Visum varchar(20),
  OrgnPmtInfId varchar(35),
  PmtInfSts varchar(35),
  ZusatzInfo varchar(max),
  Dokument varbinary(max)
);

CREATE TABLE TbGmxPain2InfAndSts (
  TbGmxPain2InfAndSts_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  TbGmxPain2Kopf_ID int NOT NULL,
  StatusId varchar(35),
  OrgnTableId varchar(35),
  OrgnBelegNr varchar(35),
  TxStatus varchar(10),
  StatusReasonCd varchar(35),
  StatusReasonTxt varchar(max),
  OrgnReferenz varchar(35),
  ZusatzInfo varchar(max),
  ErfDatum datetime,
  Visum varchar(20)
);

-- camt.054: files already read (LAST) and payment runs (ZAHL), by the camt message id
CREATE TABLE TbDebDtaFile (
  TbDebDtaFile_ID int NOT NULL PRIMARY KEY,
  FileStatus int,
  CamtMsgID varchar(35)
);

CREATE TABLE TbDebZaLauf (
  TbDebZaLauf_ID int NOT NULL PRIMARY KEY,
  CamtMsgID varchar(35)
);

-- ESR/QR credits of a payment run: detail records (RecordArt 2) and the total record (RecordArt 3)
CREATE TABLE TbDebZaImport (
  TbDebZaImport_ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  ErfDatum datetime,
  MutDatum datetime,
  Visum varchar(20),
  TbDebZaLauf_ID int,
  Betrag decimal(18,2),
  Buchtext varchar(100),
  VerDat datetime,
  FileGroup int,
  AufgabeRef varchar(35),
  Zuweisung_OK bit,
  Abklaerung bit,
  TeilNr varchar(35),
  RecordArt int,
  EinzahlDat datetime,
  GutDat datetime,
  RefZeile varchar(35),
  Mikrofilm varchar(35),
  CamtName varchar(140),
  CamtStrasse varchar(70),
  CamtHausNr varchar(16),
  CamtPlz varchar(16),
  camtOrt varchar(70),
  camtLand varchar(2)
);
