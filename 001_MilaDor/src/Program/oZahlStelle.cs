/*
 * Mutable data holder implementing IZahlStelle with sender and address lines, account numbers and
 * their integer key ids, reference-line layout values, file and archive paths, status flags and
 * audit dates. It has no logic or validation, so every member simply holds what a caller assigns.
 * Members left unset keep type defaults: strings null, ints 0, bools false and dates
 * DateTime.MinValue. BIC sits in a region of its own but is an ordinary settable property like the
 * others.
 */
using System;
using MilaDor.Interface;

namespace MilaDor.Program
{
    public class oZahlStelle : IZahlStelle
    {
        #region ModelProps
        public string Absender1 { get; set; }
        public string Absender2 { get; set; }
        public string Absender3 { get; set; }
        public string AbsenderOrt { get; set; }
        public string AbsenderPlz { get; set; }
        /// <summary>
        /// Both bools default to false, so a fresh instance reads as inactive until a caller sets
        /// Aktivcode.
        /// </summary>
        public bool Aktivcode { get; set; }
        /// <summary>
        /// AnzStellenRef, FaktnrLen, FaktNrPos and KontoNrPos are plain ints with no range checks;
        /// 0 is both their default and a possible value.
        /// </summary>
        public int AnzStellenRef { get; set; }
        public string ArchivPfad { get; set; }
        public string Art { get; set; }
        public int BankPost { get; set; }
        public string Bez { get; set; }
        public string BclNr { get; set; }
        public string DateiName { get; set; }
        public string DefaultBelegArt { get; set; }
        public bool DefaultWert { get; set; }
        public string Device { get; set; }
        public int DtaLaufNr { get; set; }
        /// <summary>
        /// ErfDatum and MutDatum are non-nullable; an unset date reads as DateTime.MinValue.
        /// </summary>
        public DateTime ErfDatum { get; set; }
        public string EsrCode { get; set; }
        public int FaktnrLen { get; set; }
        public int FaktNrPos { get; set; }
       
        public string IbanKonto { get; set; }
        public string Ident { get; set; }
        public string KAbSender { get; set; }
        public string KAuftragGeber { get; set; }
        public string KontoNr { get; set; }
        public int KontoNrPos { get; set; }
        public string LastKonto { get; set; }
        public DateTime MutDatum { get; set; }

        public string RefZeile { get; set; }
        public string SchuldRefNr { get; set; }
        public string TaxKonto { get; set; }
        /// <summary>
        /// These ids are ints, so 0 is their default when unset.
        /// </summary>
        public int TbFibKontoId { get; set; }
        public int TbFibKontoIdGut { get; set; }
        public int TbFibKontoIdLast { get; set; }
        public int TbFibKontoIdScharnier { get; set; }
        public int TbFibKontoIdTax { get; set; }
        public int TbFibWrgId { get; set; }


        /// <summary>
        /// Unlike the int ids around it, several ids are held here as one string rather than a
        /// collection.
        /// </summary>
        public string TbGmxSachGebieteIds { get; set; }
        public int TbGmxZahlStellenId { get; set; }
        public string TeilNr { get; set; }
        public string TeilNrBank { get; set; }
        public string VAdresse1 { get; set; }
        public string VAdresse2 { get; set; }
        public string VAdresse3 { get; set; }
        public string VAdresse4 { get; set; }
        public string Visum { get; set; }
        public string ZahlArt { get; set; }
        public string ZahlSt { get; set; }
        public string ZahlStCd { get; set; }

        #endregion
        #region Virtual Props
        /// <summary>
        /// An ordinary auto-property despite the region name; nothing computes it, so it holds only
        /// what is assigned.
        /// </summary>
        public string BIC { get; set; }

        #endregion
    }
}
