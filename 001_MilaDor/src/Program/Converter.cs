/*
 * Normalises payment data for ISO payment files, classifies ISO parameter combinations and pulls
 * bank clearing numbers out of IBANs. Both ReplaceUnwalidChars overloads write each listed text
 * property of a record back through ValidChars. ValidChars calls ConvertToSwift, which maps
 * accented letters and some punctuation to plain characters. GetBankClearingNummer reads a country
 * table that is built on its first call and kept in a static field for later calls. The remaining
 * helpers do not depend on each other and keep no state: they check an XML header, trim values by
 * regex and parse integers.
 */
using System;
using System.IO;
using MilaDor.Interface;
using System.Text.RegularExpressions;
using System.Text;
using System.Linq;

namespace MilaDor.Program
{
    public static class Converter
    {
        /// <summary>
        /// Filled on the first call to GetBankClearingNummer and reused afterwards; null until
        /// then.
        /// </summary>
        private static Converter.IbanDefinition[] ibanDefinitionen;

        /// <summary>
        /// Changes the record in place through its setters. Properties not named here keep their
        /// value, and null or empty values are written back unchanged.
        /// </summary>
        public static void ReplaceUnwalidChars(IZahlStelle vZahlStelle)
        {
            vZahlStelle.Absender1 = Converter.ValidChars(vZahlStelle.Absender1);
            vZahlStelle.Absender2 = Converter.ValidChars(vZahlStelle.Absender2);
            vZahlStelle.Absender3 = Converter.ValidChars(vZahlStelle.Absender3);
            vZahlStelle.AbsenderOrt = Converter.ValidChars(vZahlStelle.AbsenderOrt);
            vZahlStelle.AbsenderPlz = Converter.ValidChars(vZahlStelle.AbsenderPlz);
            vZahlStelle.ArchivPfad = Converter.ValidChars(vZahlStelle.ArchivPfad);
            vZahlStelle.Art = Converter.ValidChars(vZahlStelle.Art);
            vZahlStelle.Bez = Converter.ValidChars(vZahlStelle.Bez);
            vZahlStelle.BclNr = Converter.ValidChars(vZahlStelle.BclNr);
            vZahlStelle.DateiName = Converter.ValidChars(vZahlStelle.DateiName);
            vZahlStelle.DefaultBelegArt = Converter.ValidChars(vZahlStelle.DefaultBelegArt);
            vZahlStelle.Device = Converter.ValidChars(vZahlStelle.Device);
            vZahlStelle.EsrCode = Converter.ValidChars(vZahlStelle.EsrCode);
            vZahlStelle.IbanKonto = Converter.ValidChars(vZahlStelle.IbanKonto);
            vZahlStelle.Ident = Converter.ValidChars(vZahlStelle.Ident);
            vZahlStelle.KAbSender = Converter.ValidChars(vZahlStelle.KAbSender);
            vZahlStelle.KAuftragGeber = Converter.ValidChars(vZahlStelle.KAuftragGeber);
            vZahlStelle.KontoNr = Converter.ValidChars(vZahlStelle.KontoNr);
            vZahlStelle.LastKonto = Converter.ValidChars(vZahlStelle.LastKonto);
            vZahlStelle.RefZeile = Converter.ValidChars(vZahlStelle.RefZeile);
            vZahlStelle.SchuldRefNr = Converter.ValidChars(vZahlStelle.SchuldRefNr);
            vZahlStelle.TaxKonto = Converter.ValidChars(vZahlStelle.TaxKonto);
            vZahlStelle.TbGmxSachGebieteIds = Converter.ValidChars(vZahlStelle.TbGmxSachGebieteIds);
            vZahlStelle.TeilNr = Converter.ValidChars(vZahlStelle.TeilNr);
            vZahlStelle.TeilNrBank = Converter.ValidChars(vZahlStelle.TeilNrBank);
            vZahlStelle.VAdresse1 = Converter.ValidChars(vZahlStelle.VAdresse1);
            vZahlStelle.VAdresse2 = Converter.ValidChars(vZahlStelle.VAdresse2);
            vZahlStelle.VAdresse3 = Converter.ValidChars(vZahlStelle.VAdresse3);
            vZahlStelle.VAdresse4 = Converter.ValidChars(vZahlStelle.VAdresse4);
            vZahlStelle.Visum = Converter.ValidChars(vZahlStelle.Visum);
            vZahlStelle.ZahlArt = Converter.ValidChars(vZahlStelle.ZahlArt);
            vZahlStelle.ZahlSt = Converter.ValidChars(vZahlStelle.ZahlSt);
            vZahlStelle.ZahlStCd = Converter.ValidChars(vZahlStelle.ZahlStCd);
        }

        /// <summary>
        /// Null and empty values are returned as they came, so a null property stays null and does
        /// not become an empty string, as it would if ConvertToSwift were called directly.
        /// </summary>
        private static string ValidChars(string value)
        {
            if (!string.IsNullOrEmpty(value))
                value = Converter.ConvertToSwift(value);
            return value;
        }

        /// <summary>
        /// Cleans the payment record in place the same way as the other overload. Bic is also
        /// upper-cased after cleaning, and the null-conditional keeps a null Bic null instead of
        /// throwing.
        /// </summary>
        public static void ReplaceUnwalidChars(IFibPain001 vPainVal)
        {
            vPainVal.BeguenstigterAdr1 = Converter.ValidChars(vPainVal.BeguenstigterAdr1);
            vPainVal.BeguenstigterAdr2 = Converter.ValidChars(vPainVal.BeguenstigterAdr2);
            vPainVal.BeguenstigterAdr3 = Converter.ValidChars(vPainVal.BeguenstigterAdr3);
            vPainVal.BeguenstigterAdr4 = Converter.ValidChars(vPainVal.BeguenstigterAdr4);
            vPainVal.PlzBeguenstigter = Converter.ValidChars(vPainVal.PlzBeguenstigter);
            vPainVal.OrtBeguenstigster = Converter.ValidChars(vPainVal.OrtBeguenstigster);
            vPainVal.LandBeguenstigster = Converter.ValidChars(vPainVal.LandBeguenstigster);
            vPainVal.KreditorName = Converter.ValidChars(vPainVal.KreditorName);
            vPainVal.KreditorStrasse = Converter.ValidChars(vPainVal.KreditorStrasse);
            vPainVal.KreditorHausNr = Converter.ValidChars(vPainVal.KreditorHausNr);
            vPainVal.KreditorPlz = Converter.ValidChars(vPainVal.KreditorPlz);
            vPainVal.KreditorOrt = Converter.ValidChars(vPainVal.KreditorOrt);
            vPainVal.KreditorLand = Converter.ValidChars(vPainVal.KreditorLand);
            vPainVal.Mitteilung1 = Converter.ValidChars(vPainVal.Mitteilung1);
            vPainVal.Mitteilung2 = Converter.ValidChars(vPainVal.Mitteilung2);
            vPainVal.Mitteilung3 = Converter.ValidChars(vPainVal.Mitteilung3);
            vPainVal.Mitteilung4 = Converter.ValidChars(vPainVal.Mitteilung4);
            vPainVal.EndBeguenstigterAdr1 = Converter.ValidChars(vPainVal.EndBeguenstigterAdr1);
            vPainVal.EndBeguenstigterAdr2 = Converter.ValidChars(vPainVal.EndBeguenstigterAdr2);
            vPainVal.EndBeguenstigterAdr3 = Converter.ValidChars(vPainVal.EndBeguenstigterAdr3);
            vPainVal.EndBeguenstigterAdr4 = Converter.ValidChars(vPainVal.EndBeguenstigterAdr4);
            vPainVal.EndBeguenstigterBankKtoNr = Converter.ValidChars(vPainVal.EndBeguenstigterBankKtoNr);
            vPainVal.BelegNrFaktura = Converter.ValidChars(vPainVal.BelegNrFaktura);
            vPainVal.BelegNr = Converter.ValidChars(vPainVal.BelegNr);
            vPainVal.KontoNr = Converter.ValidChars(vPainVal.KontoNr);
            vPainVal.Iban = Converter.ValidChars(vPainVal.Iban);
            vPainVal.BankClearingNr = Converter.ValidChars(vPainVal.BankClearingNr);
            vPainVal.ZahlungsArt = Converter.ValidChars(vPainVal.ZahlungsArt);
            vPainVal.Teilnehmer = Converter.ValidChars(vPainVal.Teilnehmer);
            vPainVal.ReferenzNr = Converter.ValidChars(vPainVal.ReferenzNr);
            vPainVal.ReferenzNrPz = Converter.ValidChars(vPainVal.ReferenzNrPz);
            vPainVal.Sammelkonto = Converter.ValidChars(vPainVal.Sammelkonto);
            vPainVal.Waehrungscode = Converter.ValidChars(vPainVal.Waehrungscode);
            vPainVal.Bic = Converter.ValidChars(vPainVal.Bic)?.ToUpper();
            vPainVal.Source = Converter.ValidChars(vPainVal.Source);
        }

        /// <summary>
        /// Only the six MitBatch members return true and the four NoBatch members return false. Any
        /// other value, for example an integer cast to the enum, throws NotImplementedException.
        /// </summary>
        public static bool IsBatch(Converter.EIsoParameter t)
        {
           switch (t)
            {
                case Converter.EIsoParameter.MitSalaryMitBatchNOA:
                case Converter.EIsoParameter.MitSalaryMitBatchCND:
                case Converter.EIsoParameter.MitSalaryMitBatchCWD:
                case Converter.EIsoParameter.NoSalaryMitBatchNOA:
                case Converter.EIsoParameter.NoSalaryMitBatchCND:
                case Converter.EIsoParameter.NoSalaryMitBatchCWD:
                    return true;
                case Converter.EIsoParameter.MitSalaryNOBatchNOA:
                case Converter.EIsoParameter.MitSalaryNOBatchSIA:
                case Converter.EIsoParameter.NoSalaryNoBatchNOA:
                case Converter.EIsoParameter.NoSalaryNoBatchSIA:
                    return false;
                default:
                    throw new NotImplementedException("Not Implemented eIsoParameter:" + t.ToString());
            }
        }

        /// <summary>
        /// Depends on the declared order of EIsoParameter: the five MitSalary members come first,
        /// so every value up to MitSalaryNOBatchSIA (4) counts as salary. Reordering the enum or
        /// inserting members changes this result without any compiler error.
        /// </summary>
        public static bool IsSalary(Converter.EIsoParameter t)
        {
            if (t <= Converter.EIsoParameter.MitSalaryNOBatchSIA)
                return true;
            return false;
        }

        /// <summary>
        /// Maps each parameter to its three-letter detail code. The salary and non-salary variants
        /// of the same case share a code, and both batch and non-batch NOA give "NOA". Values
        /// outside the ten members throw.
        /// </summary>
        public static string WhatDetail(Converter.EIsoParameter t)
        {
            switch (t)
            {
                case Converter.EIsoParameter.MitSalaryMitBatchNOA:
                case Converter.EIsoParameter.NoSalaryMitBatchNOA:
                    return "NOA";
                case Converter.EIsoParameter.MitSalaryMitBatchCND:
                case Converter.EIsoParameter.NoSalaryMitBatchCND:
                    return "CND";
                case Converter.EIsoParameter.MitSalaryMitBatchCWD:
                case Converter.EIsoParameter.NoSalaryMitBatchCWD:
                    return "CWD";
                case Converter.EIsoParameter.MitSalaryNOBatchNOA:
                case Converter.EIsoParameter.NoSalaryNoBatchNOA:
                    return "NOA";
                case Converter.EIsoParameter.MitSalaryNOBatchSIA:
                case Converter.EIsoParameter.NoSalaryNoBatchSIA:
                    return "SIA";
                default:
                    throw new NotImplementedException("Not Implemented eIsoParameter:" + t.ToString());
            }
        }

        /// <summary>
        /// Used only when the record has no clearing number of its own, meaning BankClearingNr is
        /// null, empty or exactly "0". EndBeguenstigterBankKtoNr is tried first, and Iban only when
        /// that is empty. Reaching the second test requires Iban to be non-null, because its Length
        /// is read directly. Returns empty when a clearing number is already set.
        /// </summary>
        public static string HelpSetGetBankClearingNummer(
          IFibPain001 vIPain001,
          bool nullForamattierung = false)
        {
            if (!string.IsNullOrEmpty(vIPain001.EndBeguenstigterBankKtoNr) && (string.IsNullOrEmpty(vIPain001.BankClearingNr) || !(vIPain001.BankClearingNr != "0")))
                return Converter.GetBankClearingNummer(vIPain001.EndBeguenstigterBankKtoNr, nullForamattierung);
            if (vIPain001.Iban.Length > 0 && (string.IsNullOrEmpty(vIPain001.BankClearingNr) || !(vIPain001.BankClearingNr != "0")))
                return Converter.GetBankClearingNummer(vIPain001.Iban, nullForamattierung);
            return string.Empty;
        }

        /// <summary>
        /// Returns empty for null, empty or inputs shorter than 4 characters, for unknown country
        /// codes, for countries whose table entry has no clearing part, and when the IBAN length
        /// without spaces differs from the table length. The country code is compared
        /// case-sensitively against the upper-case table codes.
        /// </summary>
        public static string GetBankClearingNummer(string vibanNummer, bool nullFormattierung = false)
        {
            if (Converter.ibanDefinitionen == null)
                Converter.ibanDefinitionen = new Converter.IbanDefinition[88]
                {
          new Converter.IbanDefinition() { LandCode = "EG", ClearingStart = 0, ClearingLaenge = 0, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "AL", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "DZ", ClearingStart = 0, ClearingLaenge = 0, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "AD", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "AO", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 25 },
          new Converter.IbanDefinition() { LandCode = "AZ", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "BH", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "BE", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 16 },
          new Converter.IbanDefinition() { LandCode = "BJ", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "BA", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "BR", ClearingStart = 4, ClearingLaenge = 8, IbanLaenge = 29 },
          new Converter.IbanDefinition() { LandCode = "VG", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "BG", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "BF", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "BI", ClearingStart = 0, ClearingLaenge = 0, IbanLaenge = 16 },
          new Converter.IbanDefinition() { LandCode = "CR", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 21 },
          new Converter.IbanDefinition() { LandCode = "CI", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "DK", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 18 },
          new Converter.IbanDefinition() { LandCode = "DE", ClearingStart = 4, ClearingLaenge = 8, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "DO", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "EE", ClearingStart = 4, ClearingLaenge = 2, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "FO", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 18 },
          new Converter.IbanDefinition() { LandCode = "FI", ClearingStart = 4, ClearingLaenge = 6, IbanLaenge = 18 },
          new Converter.IbanDefinition() { LandCode = "FR", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "GA", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "GE", ClearingStart = 4, ClearingLaenge = 2, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "GI", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 23 },
          new Converter.IbanDefinition() { LandCode = "GR", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "GL", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 18 },
          new Converter.IbanDefinition() { LandCode = "GT", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "IR", ClearingStart = 0, ClearingLaenge = 0, IbanLaenge = 26 },
          new Converter.IbanDefinition() { LandCode = "IE", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "IS", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 26 },
          new Converter.IbanDefinition() { LandCode = "IL", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 23 },
          new Converter.IbanDefinition() { LandCode = "IT", ClearingStart = 5, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "JO", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 30 },
          new Converter.IbanDefinition() { LandCode = "CM", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "CV", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 25 },
          new Converter.IbanDefinition() { LandCode = "KZ", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "QA", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 29 },
          new Converter.IbanDefinition() { LandCode = "CG", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "XK", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "HR", ClearingStart = 4, ClearingLaenge = 7, IbanLaenge = 21 },
          new Converter.IbanDefinition() { LandCode = "KW", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 30 },
          new Converter.IbanDefinition() { LandCode = "LV", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 21 },
          new Converter.IbanDefinition() { LandCode = "LB", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "LI", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 21 },
          new Converter.IbanDefinition() { LandCode = "LT", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "LU", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "MG", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "ML", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "MT", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 31 },
          new Converter.IbanDefinition() { LandCode = "MR", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "MU", ClearingStart = 4, ClearingLaenge = 6, IbanLaenge = 30 },
          new Converter.IbanDefinition() { LandCode = "MK", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 19 },
          new Converter.IbanDefinition() { LandCode = "MD", ClearingStart = 4, ClearingLaenge = 2, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "MC", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "ME", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "MZ", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 25 },
          new Converter.IbanDefinition() { LandCode = "NL", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 18 },
          new Converter.IbanDefinition() { LandCode = "NO", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 15 },
          new Converter.IbanDefinition() { LandCode = "AT", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 20 },
          new Converter.IbanDefinition() { LandCode = "TL", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 23 },
          new Converter.IbanDefinition() { LandCode = "PK", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "PS", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 29 },
          new Converter.IbanDefinition() { LandCode = "PL", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "PT", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 25 },
          new Converter.IbanDefinition() { LandCode = "RO", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "SM", ClearingStart = 5, ClearingLaenge = 5, IbanLaenge = 27 },
          new Converter.IbanDefinition() { LandCode = "ST", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 25 },
          new Converter.IbanDefinition() { LandCode = "SA", ClearingStart = 4, ClearingLaenge = 2, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "SE", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "CH", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 21 },
          new Converter.IbanDefinition() { LandCode = "SN", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "RS", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "SC", ClearingStart = 4, ClearingLaenge = 8, IbanLaenge = 31 },
          new Converter.IbanDefinition() { LandCode = "SK", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "SI", ClearingStart = 4, ClearingLaenge = 2, IbanLaenge = 19 },
          new Converter.IbanDefinition() { LandCode = "ES", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "CZ", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "TN", ClearingStart = 4, ClearingLaenge = 2, IbanLaenge = 24 },
          new Converter.IbanDefinition() { LandCode = "TR", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 26 },
          new Converter.IbanDefinition() { LandCode = "UA", ClearingStart = 4, ClearingLaenge = 6, IbanLaenge = 29 },
          new Converter.IbanDefinition() { LandCode = "HU", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "AE", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 23 },
          new Converter.IbanDefinition() { LandCode = "GB", ClearingStart = 4, ClearingLaenge = 4, IbanLaenge = 22 },
          new Converter.IbanDefinition() { LandCode = "CY", ClearingStart = 4, ClearingLaenge = 3, IbanLaenge = 28 },
          new Converter.IbanDefinition() { LandCode = "CF", ClearingStart = 4, ClearingLaenge = 5, IbanLaenge = 27 }
                };
            // The length check uses the raw input, so spaces still count here. They are removed on
            // the next line before the country code and length are compared.
            if (string.IsNullOrEmpty(vibanNummer) || vibanNummer.Length < 4)
                return string.Empty;
            string iban = vibanNummer.Replace(" ", "");
            string landCode = iban.Substring(0, 2);
            // The first entry whose country code matches decides the result. Either a clearing
            // number or empty is returned, and no later entry is looked at.
            foreach (Converter.IbanDefinition ibanDef in Converter.ibanDefinitionen)
            {
                if (!(landCode != ibanDef.LandCode))
                {
                    // Example: "CH12 0012 3456 7890 1234 5" becomes "CH1200123456789012345" (21
                    // characters, matching CH). Reading 5 characters from index 4 gives "00123",
                    // which is returned as "123", or as "00123" when nullFormattierung is true.
                    if (ibanDef.ClearingLaenge > 0 && iban.Length == ibanDef.IbanLaenge)
                    {
                        if (nullFormattierung)
                            return iban.Substring(ibanDef.ClearingStart, ibanDef.ClearingLaenge);
                        // TrimStart removes only leading zeros, so a clearing part made entirely
                        // of zeros comes back as an empty string.
                        return iban.Substring(ibanDef.ClearingStart, ibanDef.ClearingLaenge).TrimStart('0');
                    }
                    return string.Empty;
                }
            }
            return string.Empty;
        }

        /// <summary>
        /// Cleans the text with ConvertToSwift, then shortens it when it is longer than 70
        /// characters. A null value becomes an empty string instead of throwing.
        /// </summary>
        public static string GetAbsender(string value)
        {
            string str = Converter.ConvertToSwift(value);
            if (str.Length <= 70)
                return str;
            return str.Substring(0, 69);
        }

        /// <summary>
        /// Ignores the success flag, so null, non-numeric, decimal or overflowing input all return
        /// 0, which cannot be told apart from a real "0".
        /// </summary>
        public static int TryParseToInt(string value)
        {
            int result;
            int.TryParse(value, out result);
            return result;
        }

        /// <summary>
        /// Returns empty for null or empty input. The replacements run left to right: several
        /// punctuation marks become ".", German umlauts expand to two letters (for example "ä" to
        /// "ae" and "Ö" to "OE"), and other accented letters mostly drop to their base letter. Some
        /// characters, such as "¬" and "ĸ", are removed. Only the pair "\r\n" is removed, so a lone
        /// "\r" or "\n" stays, and the DEL character is removed. Characters not listed pass through
        /// unchanged before the UTF-8 round trip.
        /// </summary>
        public static string ConvertToSwift(string value)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;
            return Converter.EncodeStringToUTF8(value.Replace("!", ".").Replace("#", ".").Replace("%", ".").Replace("*", ".").Replace("@", ".").Replace("_", ".").Replace("$", ".").Replace("£", ".").Replace("[", ".").Replace("]", ".").Replace("{", ".").Replace("}", ".").Replace("´", ".").Replace("~", ".").Replace("¬", "").Replace("ä", "ae").Replace("à", "a").Replace("â", "a").Replace("ã", "a").Replace("á", "a").Replace("ā", "a").Replace("ă", "a").Replace("ą", "a").Replace("å", "a").Replace("æ", "a").Replace("Â", "A").Replace("Á", "A").Replace("Ä", "AE").Replace("À", "A").Replace("Å", "A").Replace("Ã", "A").Replace("Ā", "A").Replace("Ă", "A").Replace("Ą", "A").Replace("Æ", "A").Replace("ç", "c").Replace("¢", "c").Replace("ĉ", "c").Replace("ć", "c").Replace("ċ", "c").Replace("č", "c").Replace("Ç", "C").Replace("Ć", "C").Replace("Ĉ", "C").Replace("Ċ", "C").Replace("Č", "C").Replace("ď", "d").Replace("đ", "d").Replace("ð", "d").Replace("Ð", "D").Replace("Ď", "D").Replace("Đ", "D").Replace("è", "e").Replace("ê", "e").Replace("é", "e").Replace("ë", "e").Replace("ē", "e").Replace("ĕ", "e").Replace("ė", "e").Replace("ę", "e").Replace("ě", "e").Replace("È", "E").Replace("É", "E").Replace("Ê", "E").Replace("Ë", "E").Replace("Ē", "E").Replace("Ĕ", "E").Replace("Ė", "E").Replace("Ę", "E").Replace("Ě", "E").Replace("ĝ", "g").Replace("ğ", "g").Replace("ġ", "g").Replace("ģ", "g").Replace("Ĝ", "G").Replace("Ğ", "G").Replace("Ġ", "G").Replace("Ģ", "G").Replace("ĥ", "h").Replace("ħ", "h").Replace("Ĥ", "H").Replace("Ħ", "H").Replace("í", "i").Replace("ì", "i").Replace("î", "i").Replace("ï", "i").Replace("ĩ", "i").Replace("ī", "i").Replace("ĭ", "i").Replace("į", "i").Replace("ı", "i").Replace("ĳ", "i").Replace("Ì", "I").Replace("Í", "I").Replace("Î", "I").Replace("Ï", "I").Replace("Ĩ", "I").Replace("Ī", "I").Replace("Ĭ", "I").Replace("Į", "I").Replace("İ", "I").Replace("Ĳ", "I").Replace("ĵ", "j").Replace("Ĵ", "J").Replace("ķ", "k").Replace("ĸ", "").Replace("Ķ", "K").Replace("ĺ", "l").Replace("ļ", "l").Replace("ľ", "l").Replace("ł", "l").Replace("ŀ", "l").Replace("Ĺ", "L").Replace("Ļ", "L").Replace("Ľ", "L").Replace("Ł", "L").Replace("Ŀ", "L").Replace("ñ", "n").Replace("ń", "n").Replace("ņ", "n").Replace("ň", "n").Replace("ŉ", "").Replace("ŋ", "").Replace("Ñ", "N").Replace("Ń", "N").Replace("Ņ", "N").Replace("Ň", "N").Replace("Ŋ", "").Replace("ò", "o").Replace("ó", "o").Replace("ö", "oe").Replace("ô", "o").Replace("õ", "o").Replace("ō", "o").Replace("ŏ", "o").Replace("ø", "o").Replace("ő", "o").Replace("œ", "o").Replace("Ő", "O").Replace("Ò", "O").Replace("Ó", "O").Replace("Ö", "OE").Replace("Ô", "O").Replace("Ō", "").Replace("Ŏ", "O").Replace("Õ", "O").Replace("Ø", "O").Replace("Ø", "O").Replace("Œ", "O").Replace("ŕ", "r").Replace("ŗ", "r").Replace("ř", "r").Replace("Ŕ", "R").Replace("Ŗ", "R").Replace("Ř", "R").Replace("ſ", "").Replace("ß", "s").Replace("š", "s").Replace("ś", "s").Replace("ŝ", "s").Replace("ş", "s").Replace("ș", "s").Replace("Š", "S").Replace("Ś", "S").Replace("Ŝ", "S").Replace("Ş", "S").Replace("Ș", "S").Replace("ţ", "t").Replace("ť", "t").Replace("ŧ", "t").Replace("þ", "t").Replace("ț", "t").Replace("Ţ", "T").Replace("Ť", "T").Replace("Ŧ", "T").Replace("Þ", "T").Replace("Ț", "T").Replace("û", "u").Replace("ü", "ue").Replace("ù", "u").Replace("ú", "u").Replace("ũ", "u").Replace("ū", "u").Replace("ŭ", "u").Replace("ů", "u").Replace("ű", "u").Replace("ų", "u").Replace("Ù", "U").Replace("Ü", "UE").Replace("Ú", "U").Replace("Û", "U").Replace("Ũ", "U").Replace("Ū", "U").Replace("Ŭ", "U").Replace("Ů", "U").Replace("Ű", "U").Replace("Ų", "U").Replace("ŵ", "w").Replace("Ŵ", "W").Replace("ý", "y").Replace("ÿ", "y").Replace("ŷ", "y").Replace("Ý", "Y").Replace("Ŷ", "Y").Replace("Ÿ", "Y").Replace("ž", "z").Replace("ź", "z").Replace("Ž", "Z").Replace("Ź", "Z").Replace("Ż", "Z").Replace("ż", "z").Replace("Ž", "Z").Replace("ž", "ž").Replace("\r\n", "").Replace("\x007F", ""));
        }

        /// <summary>
        /// Encodes to UTF-8 bytes and decodes them again. Well-formed text comes back unchanged,
        /// while lone surrogate characters are swapped for the Unicode replacement character by the
        /// default UTF8 encoding.
        /// </summary>
        public static string EncodeStringToUTF8(string input)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(input);
            return Encoding.UTF8.GetString(bytes, 0, bytes.Length);
        }

        /// <summary>
        /// Looks only at the start of the file for a line mentioning the schema text and a line
        /// mentioning the section text, ignoring case. The two can be on different lines, because
        /// each flag stays set once found. Both must be found for true. An empty schema or section
        /// string matches every line.
        /// </summary>
        public static bool ValidateXMLFile(string fileName, string xsdShema, string abschnitt)
        {
            int anzahlZeilen = 0;
            bool schemaGefunden = false;
            bool abschnittGefunden = false;
            try
            {
                using (StreamReader streamReader = new StreamReader(fileName))
                {
                    string zeile;
                    while ((zeile = streamReader.ReadLine()) != null)
                    {
                        // Lines containing "<!" are not searched but still count toward the limit
                        // of 15 lines.
                        if (zeile.ToLower().Contains("<!"))
                            ++anzahlZeilen;
                        else
                        {
                            if (zeile.ToLower().Contains(xsdShema.ToLower()))
                            {
                                schemaGefunden = true;
                                // A single line holding both texts ends the scan at once.
                                // Otherwise reading goes on until 15 lines have been counted or
                                // the file ends.
                                if (zeile.ToLower().Contains(abschnitt.ToLower()))
                                {
                                    abschnittGefunden = true;
                                    break;
                                }
                            }
                            if (zeile.ToLower().Contains(abschnitt.ToLower()))
                            {
                                abschnittGefunden = true;
                                if (zeile.ToLower().Contains(xsdShema.ToLower()))
                                {
                                    schemaGefunden = true;
                                    break;
                                }
                            }
                            ++anzahlZeilen;
                        }
                        // The limit is checked after every line, so at most 15 lines are read,
                        // whatever they contain.
                        if (anzahlZeilen == 15)
                            break;
                    }
                }
                // The non-short-circuit & works the same as && here because both operands are
                // plain bools.
                return abschnittGefunden & schemaGefunden;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length != 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " Converter.ValidateXmlFile", ex, null);
                throw new LannetorIsoException(ex.Message + " @Converter.ValidateXmlFile", ex, null);
            }
        }

        /// <summary>
        /// Returns value unchanged when either the pattern or the value is empty. A null value or
        /// pattern throws on its Length.
        /// </summary>
        public static string ValidateValueAndPattern(string value, string pattern, int maxlength)
        {
            if (pattern.Length == 0 || value.Length == 0)
                return value;
            // First removes every regex match, which leaves the characters outside the matches.
            // Then, starting again from the original value, it deletes every occurrence of each
            // leftover character. Example: value "AB12" with pattern "[0-9]" leaves "AB"; removing
            // "A" and "B" from "AB12" gives "12". A character that appears both inside and outside
            // a match is therefore removed everywhere.
            string result = new Regex(pattern, RegexOptions.Compiled | RegexOptions.CultureInvariant).Replace(value, m => string.Empty).ToCharArray().Aggregate(value, (current, item) => current.Replace(item.ToString(), string.Empty));
            // The cut is made after the filtering, so maxlength applies to the filtered text. A
            // maxlength below zero makes Substring throw.
            if (result.Length > maxlength)
                result = result.Substring(0, maxlength);
            return result;
        }

        /// <summary>
        /// One row of the country table. ClearingStart is a zero-based index into the IBAN without
        /// spaces, ClearingLaenge is the number of characters to take (0 means there is no clearing
        /// part), and IbanLaenge is the exact total length required.
        /// </summary>
        private struct IbanDefinition
        {
            public string LandCode;
            public int ClearingStart;
            public int ClearingLaenge;
            public int IbanLaenge;
        }

        public enum Cam054Version
        {
            Version_04,
            Version_08,
        }

        /// <summary>
        /// Carries explicit values 1 to 4, so stored or compared numbers stay fixed even if members
        /// are reordered.
        /// </summary>
        public enum ZahlungsImportRecordArt
        {
            Header = 1,
            FileRecord = 2,
            Footer = 3,
            ManRecord = 4,
        }

        public enum Pain001Version
        {
            Version01_03,
            Version01_09,
        }

        public enum ArtOfPain
        {
            Pain001,
            Pain008,
            Camt053,
            Camt054_04,
            Pain001_09,
            Camt054_08,
        }

        /// <summary>
        /// The order of these members is significant: IsSalary compares by position, treating the
        /// first five as salary. IsBatch and WhatDetail list every member explicitly and throw for
        /// any other value.
        /// </summary>
        public enum EIsoParameter
        {
            MitSalaryMitBatchNOA,
            MitSalaryMitBatchCND,
            MitSalaryMitBatchCWD,
            MitSalaryNOBatchNOA,
            MitSalaryNOBatchSIA,
            NoSalaryMitBatchNOA,
            NoSalaryMitBatchCND,
            NoSalaryMitBatchCWD,
            NoSalaryNoBatchNOA,
            NoSalaryNoBatchSIA,
        }
    }
}
