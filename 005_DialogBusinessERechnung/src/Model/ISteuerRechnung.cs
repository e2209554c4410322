/*
 * Data contract for one tax invoice. It holds the amount and its overwrite flag, the Von–Bis
 * period, reference, subject and dates, optional instalments in Raten as IRate, the e-bill
 * transaction and account IDs, the ESR customer number, the QR-IBAN, the recipient's address and
 * e-mail, and DmsFileId with the file database connection string.
 */
using System;

namespace Dialog.Business.ERechnung.Model
{
    public interface ISteuerRechnung
    {
        int SteuerObjektId { get; set; }
        int DmsFileId { get; set; }
        string ConnectionStringToFileDB { get; set; }
        double Betrag { get; set; }
        bool BetragtUeberschreibbar { get; set; }
        DateTime Von { get; set; }
        DateTime Bis { get; set; }
        string RefNr { get; set; }
        string Betreff { get; set; }
        DateTime Datum { get; set; }
        DateTime Valuta { get; set; }
        IRate[] Raten { get; set; }
        string TransactionId { get; set; }
        string TbAdrPersonId { get; set; }
        long EBillAccountId { get; set; }
        string EsrCustomerNumber { get; set; }
        string QrIban { get; set; }
        string Adresse { get; set; }
        string EMail { get; set; }
        string BezStelle { get; set; }
        string PlzOrt { get; set; }
    }
}
