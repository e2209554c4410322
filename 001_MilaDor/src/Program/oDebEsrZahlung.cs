/*
 * Carries one ESR payment record as settable properties for both IDebEsrZahlung and IDebZahlung,
 * with no behaviour of its own. It holds the amount, FileGroup and RecordArt, three dates, booking
 * text and reference strings, and the debtor's name, street, house number, postcode, town and
 * country, plus DebtAdressLine.
 */
using MilaDor.Interface;
using System;

namespace MilaDor.Program
{
    public class oDebEsrZahlung : IDebEsrZahlung, IDebZahlung
    {
        public decimal Betrag { get; set; }
        public int FileGroup { get; set; }
        public int RecordArt { get; set; }
        public DateTime VerabeitungsDatum { get; set; }
        public DateTime EinzahlungsDatum { get; set; }
        public DateTime Gutschriftsdatum { get; set; }
        public string BuchText { get; set; }
        public string AufgabeRef { get; set; }
        public string TeilnehmerNr { get; set; }
        public string ReferenzZeile { get; set; }
        public string MikroFilm { get; set; }
        public string DbtName { get; set; }
        public string DbtStrasse { get; set; }
        public string DbtHausNr { get; set; }
        public string DbtPlz { get; set; }
        public string DbtOrt { get; set; }
        public string DbtLand { get; set; }
        public string DebtAdressLine { get; set; }
    }
}
