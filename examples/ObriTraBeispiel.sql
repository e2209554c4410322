-- Seed rows of the database ObriTraBeispiel for examples/obritra-db.txt and examples/obritra-cockpit.txt (loaded
-- by the SQL Server stand-in when it makes that database): the e-bill configuration (biller 41101000001234567,
-- XML and logs to /tmp), two persons with addresses, fee invoice 1 (FaktNr 2025-0001: two VAT rates and a credit),
-- the tax invoice of tax object 100 with its PDF in the DMS table TbDmsBlob (file 1), and the e-bill history of
-- four invoices for the cockpit and one pending e-bill registration.
INSERT INTO TBGMXGLOBAL (CODEKEY, Inhalt) VALUES ('KAT_DBUPDATE', '723'), ('KAT_Gemeindename', 'Gemeinde Muster'),
  ('EWK_GEMEINDENAME', 'Musterdorf'), ('EWK_GEMEINDEPLZ', '3999'), ('KAT_ERechnung_Biller_ID', '41101000001234567'),
  ('KAT_ERechnung_LogPath', '/tmp/'), ('GMX_DMSTABLENAME_ISGMXDATEI', '1');
INSERT INTO TbEreEBillKonfiguration (TbEreEBillKonfiguration_ID, BillerID, XML_Pfad_NG, Log_Pfad_NG, Aktiv) VALUES (1, '41101000001234567', '/tmp', '/tmp/', 1);

-- persons: 1 Hans Muster (main and tax address), 2 Muster AG (main and invoice address)
INSERT INTO TBADRPERSON (TbAdrPerson_ID, PersNr, Anrede, Name, Vorname, EBillAccountID) VALUES
  (1, 1001, 'Herr', 'Muster', 'Hans', '41100000000000001'), (2, 1002, NULL, 'Muster AG', NULL, '41100000000000002');
INSERT INTO TBADRADRESS (TBADRADRESS_ID, Strasse, HausNr, HausNrZusatz, Postfach, PLZ, Ort, Land, EMail) VALUES
  (1, 'Bahnhofstrasse', '12', 'a', NULL, '3000', 'Bern', 'CH', 'hans.muster@example.ch'),
  (2, 'Seeweg', '3', NULL, 'Postfach 9', '8000', 'Zürich', 'CH', NULL),
  (3, 'Industriestrasse', '40', NULL, NULL, '4000', 'Basel', 'CH', NULL),
  (4, 'Fakturaweg', '1', NULL, NULL, '4001', 'Basel', 'CH', 'rechnungen@muster-ag.example.ch');
INSERT INTO TBADRART (TBADRART_ID, TBADRPERSON_ID, TBADRADRESS_ID, ADRESSART) VALUES (1, 1, 1, 'MAIN'), (2, 1, 2, 'STE'), (3, 2, 3, 'MAIN'), (4, 2, 4, 'FAK');

-- fee invoices (series 1, setup 1, paying office 1)
INSERT INTO TbGmxZahlStellen (TbGmxZahlStellen_ID, ZAHLST_CD, IBANKontoQR) VALUES (1, 'GEB', NULL), (2, 'STE', NULL);
INSERT INTO TbFibSerie (TbFibSerie_ID, BEZ) VALUES (1, 'Gebühren 2025');
INSERT INTO TbFakFaktSetup (TbFakFaktSetup_ID, Code, BEZ, BezStelle, Adresse1, PLZOrt, EMail) VALUES
  (1, 'WA', 'Wasser und Abwasser', 'Gemeindeverwaltung Muster', 'Dorfplatz 1', '3999 Musterdorf', 'finanzen@muster.example.ch'),
  (2, 'ST', 'Steuern', 'Steueramt Muster', 'Dorfplatz 2', '3999 Musterdorf', 'steuern@muster.example.ch');
INSERT INTO TbFakRechenart (TbFakRechenart_ID, BEZ) VALUES (1, 'Menge'), (2, 'Betrag');
INSERT INTO TbFakGrundtarif (TbFakGrundtarif_ID, TARIFNR, TbFakRechenart_ID) VALUES (1, 'WA01', 1), (2, 'WA02', 2);
INSERT INTO TbFakFakt (TbFakFakt_ID, TbFibSerie_ID, TbFakFaktSetup_ID, TbGMXZahlStellen_ID, TbAdrPerson_ID_Adr, TbAdrPerson_ID_Versand,
  EBillAcountID, FaktNr, FaktDatum, FaelligkeitsDatum, VESRRefNr, TeilnehmerNr, StornoSerie_ID) VALUES
  (1, 1, 1, 1, 1, 2, '41100000000000001', '2025-0001', '20250301', '20250331', '0100000149356>210000000000000000000010013+ 010001234>', '01-1234-5', NULL),
  (2, 1, 1, 1, 2, 2, '41100000000000002', '2025-0002', '20250302', '20250401', '0100000080005>210000000000000000000020018+ 010001234>', '01-1234-5', NULL),
  (3, 1, 1, 1, 1, 1, '41100000000000001', '2025-0003', '20250303', '20250402', '0100000050005>210000000000000000000030012+ 010001234>', '01-1234-5', 7),
  (4, 1, 1, 1, 2, 2, '41100000000000002', '2025-0004', '20250304', '20250403', '0100000020005>210000000000000000000040017+ 010001234>', '01-1234-5', NULL);
INSERT INTO TbFakFaktPos (TbFakFaktPos_ID, TbFakFakt_ID, Zeile, Zeilenart, TarifNr, Positionstext, Menge, Ansatz, Betrag, MwstBerechnungsart, MWST_Ansatz, MWST_Betrag) VALUES
  (1, 1, 1, 2, NULL, 'Ablesung vom 1.2.2025', NULL, NULL, 0, 1, 0, 0),
  (2, 1, 2, 1, 'WA01', 'Wasserverbrauch 2 m3', 2, 50, 100, 1, 8.1, 8.1),
  (3, 1, 3, 1, 'WA02', 'Grundgebühr', 1, 51.25, 51.25, 0, 2.5, 1.25),
  (4, 1, 4, 9, 'WA01', 'Gutschrift', 1, 10, 10, 1, 0, 0);

-- e-bill history for the cockpit: 1 accepted, 2 rejected by the recipient's bank, 3 cancelled, 4 printed only
INSERT INTO TbFakERechnungHistory (TbFakFakt_ID, ErstellungsModul, StatusIntern, StatusPost, ReasonCode, ReasonText, FehlerGelesen) VALUES
  (1, 'GEB', 1, 'OK', NULL, NULL, 0), (2, 'GEB', 1, 'NOK', '02', ' EbillAccountID existiert nicht!', 0),
  (3, 'GEB', 3, 'OK', NULL, NULL, 0), (4, 'DEB', 0, 'Nicht OK', NULL, NULL, 0);
INSERT INTO TbFakERechnungProtokoll (TbFakFakt_ID, Aktion, Status, Visum, ErfDatum, MutDatum) VALUES
  (1, 'Rechnung erstellt', 'OK', 'sa', '20250301 08:00', '20250301 08:00'), (1, 'Rechnung an Post übermittelt', 'OK', 'sa', '20250301 08:05', '20250301 08:05'),
  (1, 'Rechnung von Post verarbeitet', 'OK', 'sa', '20250302 06:00', '20250302 06:00'), (2, 'Rechnung an Post übermittelt', 'OK', 'sa', '20250302 08:05', '20250302 08:05');

-- a pending e-bill registration (examples/obritra-cockpit.txt): a second account for Hans Muster, not yet assigned
INSERT INTO TbKatPersonPendentEBillAccount (EBillAccountID, Name, Vorname, Strasse, HausNr, PLZ, Ort, TelefonNr, EMail, Status, TbEreEBillKonfiguration_ID)
  VALUES ('41100000000000021', 'Muster', 'Hans', 'Bahnhofstrasse 12a', '', '3000', 'Bern', '031 123 45 67', 'hans.muster@example.ch', '1', 1);

-- tax invoice of tax object 100 (debtor item 1, year 2025, person 1) and its PDF (DMS file 1)
INSERT INTO TbSteSysSte (SysJahr, SysVesrKontoArt, SysVesrTeilNr, SysZaStCd) VALUES (2025, 'P', '010123456', 'STE');
INSERT INTO TbDebDebitor (TbDebDebitor_ID, TBADRPERSON_ID) VALUES (1, 1);
INSERT INTO TbDebPosten (TbDebPosten_ID, TbDebDebitor_ID_Adr, TbFakFaktSetup_ID, FAKTNR, FAKTDAT, STEUEROBJEKT, STEUERPOSTEN, JAHR, VALUTA, BETREFF, SALDO) VALUES
  (1, 1, 2, 'S-2025-100', '20250301', 100, 1, 2025, '20250430', 'Gemeindesteuern 2025', 1234.50);
INSERT INTO TBDEBPOSTENPOS (TBDEBPOSTENPOS_ID, TBDEBPOSTEN_ID, TRANSAKTIONSART_CD, RefNr) VALUES
  (11, 1, 'StSo', '000000000000000000001000015'), (12, 1, 'Zins', NULL);
INSERT INTO TbSteSubjekt (StSID, StSAdrID) VALUES (1, 1);
INSERT INTO TbSteObjekt (StOID, StOStSID) VALUES (100, 1);
INSERT INTO TbSysFSY (Shortname) VALUES ('STE');
INSERT INTO TbDmsBlob (TbGmxDatei_ID, DateiTyp, Datei) VALUES (1, 'pdf', CAST('%PDF-1.4
1 0 obj
<< /Type /Catalog /Pages 2 0 R >>
endobj
2 0 obj
<< /Type /Pages /Kids [3 0 R] /Count 1 >>
endobj
3 0 obj
<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>
endobj
4 0 obj
<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>
endobj
5 0 obj
<< /Length 57 >>
stream
BT /F1 18 Tf 72 760 Td (Gemeinde Muster - Rechnung) Tj ET
endstream
endobj
xref
0 6
0000000000 65535 f 
0000000009 00000 n 
0000000058 00000 n 
0000000115 00000 n 
0000000241 00000 n 
0000000311 00000 n 
trailer
<< /Size 6 /Root 1 0 R >>
startxref
418
%%EOF
' AS varbinary(max)));
