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
        private static Converter.sIbanDefStruckt[] backupIbanTestFild;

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

        private static string ValidChars(string value)
        {
            if (!string.IsNullOrEmpty(value))
                value = Converter.ConvertToSwift(value);
            return value;
        }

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

        public static bool IsSalary(Converter.EIsoParameter t)
        {
            if (t <= Converter.EIsoParameter.MitSalaryNOBatchSIA)
                return true;
            return false;
        }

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

        public static string GetBankClearingNummer(string vibanNummer, bool nullFormattierung = false)
        {
            if (Converter.backupIbanTestFild == null)
                Converter.backupIbanTestFild = new Converter.sIbanDefStruckt[88]
                {
          new Converter.sIbanDefStruckt() { c = "EG", s = 0, l = 0, t = 27 },
          new Converter.sIbanDefStruckt() { c = "AL", s = 4, l = 3, t = 28 },
          new Converter.sIbanDefStruckt() { c = "DZ", s = 0, l = 0, t = 24 },
          new Converter.sIbanDefStruckt() { c = "AD", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "AO", s = 4, l = 4, t = 25 },
          new Converter.sIbanDefStruckt() { c = "AZ", s = 4, l = 4, t = 28 },
          new Converter.sIbanDefStruckt() { c = "BH", s = 4, l = 4, t = 22 },
          new Converter.sIbanDefStruckt() { c = "BE", s = 4, l = 3, t = 16 },
          new Converter.sIbanDefStruckt() { c = "BJ", s = 4, l = 5, t = 28 },
          new Converter.sIbanDefStruckt() { c = "BA", s = 4, l = 3, t = 20 },
          new Converter.sIbanDefStruckt() { c = "BR", s = 4, l = 8, t = 29 },
          new Converter.sIbanDefStruckt() { c = "VG", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "BG", s = 4, l = 4, t = 22 },
          new Converter.sIbanDefStruckt() { c = "BF", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "BI", s = 0, l = 0, t = 16 },
          new Converter.sIbanDefStruckt() { c = "CR", s = 4, l = 3, t = 21 },
          new Converter.sIbanDefStruckt() { c = "CI", s = 4, l = 5, t = 28 },
          new Converter.sIbanDefStruckt() { c = "DK", s = 4, l = 4, t = 18 },
          new Converter.sIbanDefStruckt() { c = "DE", s = 4, l = 8, t = 22 },
          new Converter.sIbanDefStruckt() { c = "DO", s = 4, l = 4, t = 28 },
          new Converter.sIbanDefStruckt() { c = "EE", s = 4, l = 2, t = 20 },
          new Converter.sIbanDefStruckt() { c = "FO", s = 4, l = 4, t = 18 },
          new Converter.sIbanDefStruckt() { c = "FI", s = 4, l = 6, t = 18 },
          new Converter.sIbanDefStruckt() { c = "FR", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "GA", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "GE", s = 4, l = 2, t = 22 },
          new Converter.sIbanDefStruckt() { c = "GI", s = 4, l = 4, t = 23 },
          new Converter.sIbanDefStruckt() { c = "GR", s = 4, l = 3, t = 27 },
          new Converter.sIbanDefStruckt() { c = "GL", s = 4, l = 4, t = 18 },
          new Converter.sIbanDefStruckt() { c = "GT", s = 4, l = 4, t = 28 },
          new Converter.sIbanDefStruckt() { c = "IR", s = 0, l = 0, t = 26 },
          new Converter.sIbanDefStruckt() { c = "IE", s = 4, l = 4, t = 22 },
          new Converter.sIbanDefStruckt() { c = "IS", s = 4, l = 4, t = 26 },
          new Converter.sIbanDefStruckt() { c = "IL", s = 4, l = 3, t = 23 },
          new Converter.sIbanDefStruckt() { c = "IT", s = 5, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "JO", s = 4, l = 4, t = 30 },
          new Converter.sIbanDefStruckt() { c = "CM", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "CV", s = 4, l = 4, t = 25 },
          new Converter.sIbanDefStruckt() { c = "KZ", s = 4, l = 3, t = 20 },
          new Converter.sIbanDefStruckt() { c = "QA", s = 4, l = 4, t = 29 },
          new Converter.sIbanDefStruckt() { c = "CG", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "XK", s = 4, l = 4, t = 20 },
          new Converter.sIbanDefStruckt() { c = "HR", s = 4, l = 7, t = 21 },
          new Converter.sIbanDefStruckt() { c = "KW", s = 4, l = 4, t = 30 },
          new Converter.sIbanDefStruckt() { c = "LV", s = 4, l = 4, t = 21 },
          new Converter.sIbanDefStruckt() { c = "LB", s = 4, l = 4, t = 28 },
          new Converter.sIbanDefStruckt() { c = "LI", s = 4, l = 5, t = 21 },
          new Converter.sIbanDefStruckt() { c = "LT", s = 4, l = 5, t = 20 },
          new Converter.sIbanDefStruckt() { c = "LU", s = 4, l = 3, t = 20 },
          new Converter.sIbanDefStruckt() { c = "MG", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "ML", s = 4, l = 5, t = 28 },
          new Converter.sIbanDefStruckt() { c = "MT", s = 4, l = 4, t = 31 },
          new Converter.sIbanDefStruckt() { c = "MR", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "MU", s = 4, l = 6, t = 30 },
          new Converter.sIbanDefStruckt() { c = "MK", s = 4, l = 3, t = 19 },
          new Converter.sIbanDefStruckt() { c = "MD", s = 4, l = 2, t = 24 },
          new Converter.sIbanDefStruckt() { c = "MC", s = 4, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "ME", s = 4, l = 3, t = 22 },
          new Converter.sIbanDefStruckt() { c = "MZ", s = 4, l = 4, t = 25 },
          new Converter.sIbanDefStruckt() { c = "NL", s = 4, l = 4, t = 18 },
          new Converter.sIbanDefStruckt() { c = "NO", s = 4, l = 4, t = 15 },
          new Converter.sIbanDefStruckt() { c = "AT", s = 4, l = 5, t = 20 },
          new Converter.sIbanDefStruckt() { c = "TL", s = 4, l = 3, t = 23 },
          new Converter.sIbanDefStruckt() { c = "PK", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "PS", s = 4, l = 4, t = 29 },
          new Converter.sIbanDefStruckt() { c = "PL", s = 4, l = 3, t = 28 },
          new Converter.sIbanDefStruckt() { c = "PT", s = 4, l = 4, t = 25 },
          new Converter.sIbanDefStruckt() { c = "RO", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "SM", s = 5, l = 5, t = 27 },
          new Converter.sIbanDefStruckt() { c = "ST", s = 4, l = 4, t = 25 },
          new Converter.sIbanDefStruckt() { c = "SA", s = 4, l = 2, t = 24 },
          new Converter.sIbanDefStruckt() { c = "SE", s = 4, l = 3, t = 24 },
          new Converter.sIbanDefStruckt() { c = "CH", s = 4, l = 5, t = 21 },
          new Converter.sIbanDefStruckt() { c = "SN", s = 4, l = 5, t = 28 },
          new Converter.sIbanDefStruckt() { c = "RS", s = 4, l = 3, t = 22 },
          new Converter.sIbanDefStruckt() { c = "SC", s = 4, l = 8, t = 31 },
          new Converter.sIbanDefStruckt() { c = "SK", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "SI", s = 4, l = 2, t = 19 },
          new Converter.sIbanDefStruckt() { c = "ES", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "CZ", s = 4, l = 4, t = 24 },
          new Converter.sIbanDefStruckt() { c = "TN", s = 4, l = 2, t = 24 },
          new Converter.sIbanDefStruckt() { c = "TR", s = 4, l = 5, t = 26 },
          new Converter.sIbanDefStruckt() { c = "UA", s = 4, l = 6, t = 29 },
          new Converter.sIbanDefStruckt() { c = "HU", s = 4, l = 3, t = 28 },
          new Converter.sIbanDefStruckt() { c = "AE", s = 4, l = 3, t = 23 },
          new Converter.sIbanDefStruckt() { c = "GB", s = 4, l = 4, t = 22 },
          new Converter.sIbanDefStruckt() { c = "CY", s = 4, l = 3, t = 28 },
          new Converter.sIbanDefStruckt() { c = "CF", s = 4, l = 5, t = 27 }
                };
            if (string.IsNullOrEmpty(vibanNummer) || vibanNummer.Length < 4)
                return string.Empty;
            string str = vibanNummer.Replace(" ", "");
            string vCountyCode = str.Substring(0, 2);
            foreach (Converter.sIbanDefStruckt sIbanDefStruckt in Converter.backupIbanTestFild)
            {
                if (!(vCountyCode != sIbanDefStruckt.c))
                {
                    if (sIbanDefStruckt.l > 0 && str.Length == sIbanDefStruckt.t)
                    {
                        if (nullFormattierung)
                            return str.Substring(sIbanDefStruckt.s, sIbanDefStruckt.l);
                        return str.Substring(sIbanDefStruckt.s, sIbanDefStruckt.l).TrimStart('0');
                    }
                    return string.Empty;
                }
            }
            return string.Empty;
        }

        public static string GetAbsender(string value)
        {
            string str = Converter.ConvertToSwift(value);
            if (str.Length <= 70)
                return str;
            return str.Substring(0, 69);
        }

        public static int TryParseToInt(string value)
        {
            int result;
            int.TryParse(value, out result);
            return result;
        }

        public static string ConvertToSwift(string value)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;
            return Converter.EncodeStringToUTF8(value.Replace("!", ".").Replace("#", ".").Replace("%", ".").Replace("*", ".").Replace("@", ".").Replace("_", ".").Replace("$", ".").Replace("£", ".").Replace("[", ".").Replace("]", ".").Replace("{", ".").Replace("}", ".").Replace("´", ".").Replace("~", ".").Replace("¬", "").Replace("ä", "ae").Replace("à", "a").Replace("â", "a").Replace("ã", "a").Replace("á", "a").Replace("ā", "a").Replace("ă", "a").Replace("ą", "a").Replace("å", "a").Replace("æ", "a").Replace("Â", "A").Replace("Á", "A").Replace("Ä", "AE").Replace("À", "A").Replace("Å", "A").Replace("Ã", "A").Replace("Ā", "A").Replace("Ă", "A").Replace("Ą", "A").Replace("Æ", "A").Replace("ç", "c").Replace("¢", "c").Replace("ĉ", "c").Replace("ć", "c").Replace("ċ", "c").Replace("č", "c").Replace("Ç", "C").Replace("Ć", "C").Replace("Ĉ", "C").Replace("Ċ", "C").Replace("Č", "C").Replace("ď", "d").Replace("đ", "d").Replace("ð", "d").Replace("Ð", "D").Replace("Ď", "D").Replace("Đ", "D").Replace("è", "e").Replace("ê", "e").Replace("é", "e").Replace("ë", "e").Replace("ē", "e").Replace("ĕ", "e").Replace("ė", "e").Replace("ę", "e").Replace("ě", "e").Replace("È", "E").Replace("É", "E").Replace("Ê", "E").Replace("Ë", "E").Replace("Ē", "E").Replace("Ĕ", "E").Replace("Ė", "E").Replace("Ę", "E").Replace("Ě", "E").Replace("ĝ", "g").Replace("ğ", "g").Replace("ġ", "g").Replace("ģ", "g").Replace("Ĝ", "G").Replace("Ğ", "G").Replace("Ġ", "G").Replace("Ģ", "G").Replace("ĥ", "h").Replace("ħ", "h").Replace("Ĥ", "H").Replace("Ħ", "H").Replace("í", "i").Replace("ì", "i").Replace("î", "i").Replace("ï", "i").Replace("ĩ", "i").Replace("ī", "i").Replace("ĭ", "i").Replace("į", "i").Replace("ı", "i").Replace("ĳ", "i").Replace("Ì", "I").Replace("Í", "I").Replace("Î", "I").Replace("Ï", "I").Replace("Ĩ", "I").Replace("Ī", "I").Replace("Ĭ", "I").Replace("Į", "I").Replace("İ", "I").Replace("Ĳ", "I").Replace("ĵ", "j").Replace("Ĵ", "J").Replace("ķ", "k").Replace("ĸ", "").Replace("Ķ", "K").Replace("ĺ", "l").Replace("ļ", "l").Replace("ľ", "l").Replace("ł", "l").Replace("ŀ", "l").Replace("Ĺ", "L").Replace("Ļ", "L").Replace("Ľ", "L").Replace("Ł", "L").Replace("Ŀ", "L").Replace("ñ", "n").Replace("ń", "n").Replace("ņ", "n").Replace("ň", "n").Replace("ŉ", "").Replace("ŋ", "").Replace("Ñ", "N").Replace("Ń", "N").Replace("Ņ", "N").Replace("Ň", "N").Replace("Ŋ", "").Replace("ò", "o").Replace("ó", "o").Replace("ö", "oe").Replace("ô", "o").Replace("õ", "o").Replace("ō", "o").Replace("ŏ", "o").Replace("ø", "o").Replace("ő", "o").Replace("œ", "o").Replace("Ő", "O").Replace("Ò", "O").Replace("Ó", "O").Replace("Ö", "OE").Replace("Ô", "O").Replace("Ō", "").Replace("Ŏ", "O").Replace("Õ", "O").Replace("Ø", "O").Replace("Ø", "O").Replace("Œ", "O").Replace("ŕ", "r").Replace("ŗ", "r").Replace("ř", "r").Replace("Ŕ", "R").Replace("Ŗ", "R").Replace("Ř", "R").Replace("ſ", "").Replace("ß", "s").Replace("š", "s").Replace("ś", "s").Replace("ŝ", "s").Replace("ş", "s").Replace("ș", "s").Replace("Š", "S").Replace("Ś", "S").Replace("Ŝ", "S").Replace("Ş", "S").Replace("Ș", "S").Replace("ţ", "t").Replace("ť", "t").Replace("ŧ", "t").Replace("þ", "t").Replace("ț", "t").Replace("Ţ", "T").Replace("Ť", "T").Replace("Ŧ", "T").Replace("Þ", "T").Replace("Ț", "T").Replace("û", "u").Replace("ü", "ue").Replace("ù", "u").Replace("ú", "u").Replace("ũ", "u").Replace("ū", "u").Replace("ŭ", "u").Replace("ů", "u").Replace("ű", "u").Replace("ų", "u").Replace("Ù", "U").Replace("Ü", "UE").Replace("Ú", "U").Replace("Û", "U").Replace("Ũ", "U").Replace("Ū", "U").Replace("Ŭ", "U").Replace("Ů", "U").Replace("Ű", "U").Replace("Ų", "U").Replace("ŵ", "w").Replace("Ŵ", "W").Replace("ý", "y").Replace("ÿ", "y").Replace("ŷ", "y").Replace("Ý", "Y").Replace("Ŷ", "Y").Replace("Ÿ", "Y").Replace("ž", "z").Replace("ź", "z").Replace("Ž", "Z").Replace("Ź", "Z").Replace("Ż", "Z").Replace("ż", "z").Replace("Ž", "Z").Replace("ž", "ž").Replace("\r\n", "").Replace("\x007F", ""));
        }

        public static string EncodeStringToUTF8(string input)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(input);
            return Encoding.UTF8.GetString(bytes, 0, bytes.Length);
        }

        public static bool ValidateXMLFile(string fileName, string xsdShema, string abschnitt)
        {
            int num1 = 0;
            bool flag1 = false;
            bool flag2 = false;
            try
            {
                using (StreamReader streamReader = new StreamReader(fileName))
                {
                    string str;
                    while ((str = streamReader.ReadLine()) != null)
                    {
                        if (str.ToLower().Contains("<!"))
                            ++num1;
                        else
                        {
                            if (str.ToLower().Contains(xsdShema.ToLower()))
                            {
                                flag1 = true;
                                if (str.ToLower().Contains(abschnitt.ToLower()))
                                {
                                    flag2 = true;
                                    break;
                                }
                            }
                            if (str.ToLower().Contains(abschnitt.ToLower()))
                            {
                                flag2 = true;
                                if (str.ToLower().Contains(xsdShema.ToLower()))
                                {
                                    flag1 = true;
                                    break;
                                }
                            }
                            ++num1;
                        }
                        if (num1 == 15)
                            break;
                    }
                }
                return flag2 & flag1;
            }
            catch (LannetorIsoException ex)
            {
                if (ex.Meldung.Length != 0)
                    throw new LannetorIsoException(ex.Message + Environment.NewLine + ex.Meldung + " Converter.ValidateXmlFile", ex, null);
                throw new LannetorIsoException(ex.Message + " @Converter.ValidateXmlFile", ex, null);
            }
        }

        public static string ValidateValueAndPattern(string value, string pattern, int maxlength)
        {
            if (pattern.Length == 0 || value.Length == 0)
                return value;
            string result = new Regex(pattern, RegexOptions.Compiled | RegexOptions.CultureInvariant).Replace(value, m => string.Empty).ToCharArray().Aggregate(value, (current, item) => current.Replace(item.ToString(), string.Empty));
            if (result.Length > maxlength)
                result = result.Substring(0, maxlength);
            return result;
        }

        private struct sIbanDefStruckt
        {
            public string c;
            public int s;
            public int l;
            public int t;
        }

        public enum Cam054Version
        {
            Version_04,
            Version_08,
        }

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
