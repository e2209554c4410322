/*
 * Flat mutable record of a single payment, exposed through both IFibPain008 and IFibPain001, so
 * one instance can serve either interface. It groups ids, beneficiary and end-beneficiary address
 * lines, message lines, document numbers and dates, amounts, account and bank data, creditor
 * address, QR-code address and flags. It has no logic or validation: members left unset keep their
 * type defaults, so strings stay null, ints 0, bools false and dates DateTime.MinValue, and any
 * caller must treat those as missing.
 */
using System;
using MilaDor.Interface;

namespace MilaDor.Program
{
    /// <summary>
    /// Members of both interfaces are served by the same properties, so a value set through one
    /// interface is seen through the other.
    /// </summary>
    public class oPain008 : IFibPain008, IFibPain001
    {
        public int ZahlungId { get; set; }
        public int PostenId { get; set; }
        public int AdrPersonId { get; set; }
        public string BeguenstigterAdr1 { get; set; }
        public string BeguenstigterAdr2 { get; set; }
        public string BeguenstigterAdr3 { get; set; }
        public string BeguenstigterAdr4 { get; set; }
        public string PlzBeguenstigter { get; set; }
        public string OrtBeguenstigster { get; set; }
        public string LandBeguenstigster { get; set; }
        public string Mitteilung1 { get; set; }
        public string Mitteilung2 { get; set; }
        public string Mitteilung3 { get; set; }
        public string Mitteilung4 { get; set; }
        public string EndBeguenstigterAdr1 { get; set; }
        public string EndBeguenstigterAdr2 { get; set; }
        public string EndBeguenstigterAdr3 { get; set; }
        public string EndBeguenstigterAdr4 { get; set; }
        public string EndBeguenstigterBankKtoNr { get; set; }
        public string BelegNrFaktura { get; set; }
        public string BelegNr { get; set; }
        /// <summary>
        /// Non-nullable DateTime: an unset date reads as DateTime.MinValue rather than null.
        /// </summary>
        public DateTime Valuta { get; set; }
        public DateTime SkontoVerfall { get; set; }
        public DateTime BelegDatum { get; set; }
        /// <summary>
        /// Brutto, Netto and Skonto are decimal, so amounts keep exact decimal fractions without
        /// binary rounding.
        /// </summary>
        public decimal Brutto { get; set; }
        public decimal Netto { get; set; }
        public decimal Skonto { get; set; }
        public string KontoNr { get; set; }
        public string Iban { get; set; }
        public string BankClearingNr { get; set; }
        public string ZahlungsArt { get; set; }
        public string Teilnehmer { get; set; }
        public string ReferenzNr { get; set; }
        public string ReferenzNrPz { get; set; }
        public string Sammelkonto { get; set; }
        /// <summary>
        /// ZahlStelle here is an int key, unlike the string ZahlSt in oZahlStelle.
        /// </summary>
        public int ZahlStelle { get; set; }
        public int LaufId { get; set; }
        public string Waehrungscode { get; set; }
        public bool ZahlungAnVertreter { get; set; }
        public string Bic { get; set; }
        public string Source { get; set; }
        public string KreditorName { get; set; }
        public string KreditorStrasse { get; set; }
        public string KreditorHausNr { get; set; }
        public string KreditorPlz { get; set; }
        public string KreditorOrt { get; set; }
        public string KreditorLand { get; set; }
        /// <summary>
        /// The bool flags default to false, so a record is not treated as direct debit, as carrying
        /// a QR code or as paid to a representative until set.
        /// </summary>
        public bool IsDebitDirect { get; set; }
        public string LaufNr { get; set; }
        /// <summary>
        /// The QrCode address fields below are separate from both the beneficiary and the creditor
        /// address fields and are filled independently.
        /// </summary>
        public bool HasQrCode { get; set; }
        public string QrCodeName { get; set; }
        public string QrCodeStrasse { get; set; }
        public string QrCodeHausNummer { get; set; }
        public string QrCodePlz { get; set; }
        public string QrCodeOrt { get; set; }
        public string QrCodeLand { get; set; }
        public string AdressTyp { get; set; }
        public string EndBeguenstigterOrt { get; set; }
        public string EndBeguenstigterLand { get; set; }
    }
}
