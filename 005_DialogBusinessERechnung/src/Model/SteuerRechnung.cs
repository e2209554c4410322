/*
 * Settable data holder that implements ISteuerRechnung and has no logic or validation of its own.
 */
using System;

namespace Dialog.Business.ERechnung.Model
{
    public class SteuerRechnung : ISteuerRechnung
    {
        public int SteuerObjektId { get; set; }
        public int DmsFileId { get; set; }
        public string ConnectionStringToFileDB { get; set; }
        public double Betrag { get; set; }
        public bool BetragtUeberschreibbar { get; set; }
        public DateTime Von { get; set; }
        public DateTime Bis { get; set; }
        public string RefNr { get; set; }
        public string Betreff { get; set; }
        public DateTime Datum { get; set; }
        public DateTime Valuta { get; set; }
        /// <summary>
        /// Not initialised here, so Raten is null until a caller assigns an array.
        /// </summary>
        public IRate[] Raten { get; set; }
        public string TransactionId { get; set; }
        /// <summary>
        /// Held as a string, while SQLManager.ExecuteGetAddresCommand takes an int id, so callers
        /// have to convert it first.
        /// </summary>
        public string TbAdrPersonId { get; set; }
        public long EBillAccountId { get; set; }
        public string EsrCustomerNumber { get; set; }
        public string QrIban { get; set; }
        public string Adresse { get; set; }
        public string EMail { get; set; }
        public string BezStelle { get; set; }
        public string PlzOrt { get; set; }
    }
}
