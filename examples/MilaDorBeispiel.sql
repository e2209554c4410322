-- Seed rows of the database MilaDorBeispiel for examples/milador-pain.txt (loaded by the SQL Server stand-in
-- when it makes that database): a paying account, three persons, a creditor payment proposal (fibu series 11),
-- a debtor refund run (5) and a direct-debit order (42, due 2025-01-31).
INSERT INTO TBGMXCODE (CODEART, CODEKEY, FFTXT1, FFTXT2) VALUES ('TB112', 'CH', 'CH Schweiz', 'CH');
INSERT INTO TBFIBWRG (TBFIBWRG_ID, ISOCODE) VALUES (1, 'CHF');
INSERT INTO TbGmxZahlStellen (TbGmxZahlStellen_ID, ABSENDER1, ABSENDER2, ABSENDERPLZ, ABSENDERORT, AKTIVCODE, DEFAULTWERT, BClNr, IBANKonto, ESRCODE, TEILNR, TBFIBWRG_ID)
  VALUES (7, 'Gemeinde Muster', 'Finanzen', '3000', 'Bern', 1, 0, '700', 'CH5604835012345678009', '010001628', '12345', 1);
INSERT INTO TBADRPERSON (TbAdrPerson_ID, Name, Vorname) VALUES (1, 'Meier', 'Anna'), (2, 'Holzbau AG', ''), (3, 'Keller', 'Beat');
INSERT INTO TBADRADRESS (TBADRADRESS_ID, Strasse, HausNr, PLZ, Ort, Land) VALUES (1, 'Bahnhofstrasse', '1', '3001', 'Bern', 'CH'),
  (2, 'Industrieweg', '12', '3600', 'Thun', 'CH'), (3, 'Dorfplatz', '3', '3800', 'Interlaken', 'CH');
INSERT INTO TBADRART (TBADRART_ID, TBADRPERSON_ID, TBADRADRESS_ID, ADRESSART) VALUES (1, 1, 1, 'MAIN'), (2, 2, 2, 'MAIN'), (3, 3, 3, 'MAIN');

-- creditor payment proposal: a QR bill and a plain IBAN payment
INSERT INTO TbFibKonto (TbFibKonto_ID, KontoNr) VALUES (1, '2000');
INSERT INTO tbfibperiode (TBFIBPERIODE_ID) VALUES (1);
INSERT INTO TbFibPerJahr (TbFibPeriode_ID, TbFibJahr_ID) VALUES (1, 1);
INSERT INTO TBFIBJAHR (TBFIBJAHR_ID, Jahr, TbFibBuchhaltung_ID) VALUES (1, 2025, 3);
INSERT INTO TbFibSerie (TbFibSerie_ID, bez, TBFIBPERIODE_ID) VALUES (11, 'Zahlungen Januar', 1);
INSERT INTO TbKreKreditoren (TbKreKreditoren_ID, TbAdrPerson_Id) VALUES (1, 2), (2, 1);
INSERT INTO TbKrePosten (TbKrePosten_ID, TbKreKreditoren_ID, BelegNrFak, BelegNr, BelegDatum, SkontoVerfall, EndVerfall, ZWegArt_Cd, Brutto, Netto, Saldo, TbFibSerie_ID_Zahl, TbFibKonto_ID, TbFibSerie_ID, TBFIBWRG_ID)
  VALUES (1, 1, 'HB-2025-17', 1, '20250102', '20250120', '20250131', 'Q', 1250.40, 1250.40, 1250.40, 11, 1, 11, 1),
         (2, 2, 'Spesen 01', 2, '20250105', '20250120', '20250131', 'I', 86.00, 86.00, 86.00, 11, 1, 11, 1);
INSERT INTO TbKrePostenZweg (TbKrePosten_ID, IBAN, REFERENZNR, Mitteilung1, Beg_Adr1) VALUES
  (1, 'CH4431999123000889012', '210000000003139471430009017', '', 'Holzbau AG'),
  (2, 'CH9300762011623852957', '', 'Spesen Januar', 'Anna Meier');

-- debtor refund run 5
INSERT INTO TbDebDebitor (TbDebDebitor_ID, TBADRPERSON_ID) VALUES (1, 1), (3, 3);
INSERT INTO TbDebZahlVerb (TbDebZahlVerb_ID, TbDebDebitor_ID, TbGmxSachgebiete_ID, ZahlungAnVertreter, Betreff, IBANKonto, BclNr, BIC, Zahl_CD, aktiv) VALUES
  (1, 1, 1, 0, 'Rueckzahlung', 'CH9300762011623852957', '762', '', 'I', 1), (3, 3, 1, 0, 'Rueckzahlung', 'CH5800791123000889012', '791', '', 'I', 1);
INSERT INTO TbDebPosten (TbDebPosten_ID, TbDebDebitor_ID_Adr, TbGmxSachgebiete_ID, Betreff, FAKTDAT, FAKTNR, TbDebZahlVerb_ID) VALUES
  (1, 1, 1, 'Steuern 2024', '20250105', 'R-1001', 1), (3, 3, 1, 'Steuern 2024', '20250105', 'R-1003', 3);
INSERT INTO TbDebRueckZahlung (TbDebRueckZahlung_ID, AusfuehrDatum, TbGmxZahlStellen_ID) VALUES (5, '20250310', 7);
INSERT INTO TbDebRueckZahlungDetail (TbDebRueckZahlungDetail_ID, TbDebRueckZahlung_ID, TbDebPosten_ID, Saldo, Rueckzahlung) VALUES (1, 5, 1, 45.50, 45.50), (2, 5, 3, 120.00, 120.00);

-- direct-debit order 42 (LSV+: the paying account's clearing number is not 9000)
INSERT INTO TbDebBADLSV (TbDebBADLSV_ID, TbDebPosten_ID, TbGmxZahlStellen_ID, FaelligkeitsDatum, AuftragsNr, TransLaufNr, Betrag, Mitteilung1, RefZeileK) VALUES
  (1, 1, 7, '20250131', '42', '1', 310.00, 'Rechnung R-1001', '000000000000000000000010016'),
  (2, 3, 7, '20250131', '42', '2', 95.20, 'Rechnung R-1003', '000000000000000000000010032');
