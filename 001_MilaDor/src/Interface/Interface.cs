/*
 * Declares the contract with COM clients and the record shapes the rest of the code exchanges.
 * IComInterop is the callable surface, and IComInteropEvents is the IDispatch sink through which
 * errors arrive as ErrorMessageArgs. The remaining interfaces declare records made only of
 * settable properties. IFibPain008 extends IFibPain001, and the IFibPain002 interfaces nest as
 * group, payment information and transaction.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

// The MilaDor.Interface types that every file of the part imports: the COM interface and event source of
// Programm, the event argument, and the interfaces of the payment records (members as the code uses them).
namespace MilaDor.Interface
{
    /// <summary>
    /// With ClassInterfaceType.None and no implemented interface, COM clients reach this class only
    /// late-bound through IDispatch.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class ErrorMessageArgs
    {
        /// <summary>
        /// COM needs a public parameterless constructor to create the class; this one leaves Error
        /// null.
        /// </summary>
        public ErrorMessageArgs()
        {
        }

        public ErrorMessageArgs(string error)
        {
            this.Error = error;
        }

        /// <summary>
        /// It can be set only through the constructor, so a handler sees the message the raiser
        /// supplied and cannot change it.
        /// </summary>
        public string Error { get; private set; }
    }

    /// <summary>
    /// Because the interface is dispatch-only, a client's OnError handler is invoked through
    /// IDispatch by name rather than through a vtable slot.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IComInteropEvents
    {
        void OnError(ErrorMessageArgs eargs);
    }

    /// <summary>
    /// Without an InterfaceType attribute the interface is dual, so early-bound clients depend on
    /// member order. Inserting, removing or reordering members shifts the vtable and breaks
    /// compiled clients; appending at the end does not.
    /// </summary>
    [ComVisible(true)]
    public interface IComInterop
    {
        /// <summary>
        /// By default, bool parameters and results marshal to COM as VARIANT_BOOL and DateTime as
        /// DATE.
        /// </summary>
        bool OpenConnection(string strDbSource, string strDbDatabase, string strDbUser, string strDbPasswort);
        string GetPain001ForDebitor(int rueckzahlungId);
        string GetPain001ForFibuKreditor(int buchhaltungId, int fibserieId, DateTime ausfuehrungsdatum, int ZahlStelle);
        string GetPain008(int auftragsnummer, DateTime faelligkeitsdatum, string vertragsnummer);
        void SetDetailanzeige(string value);
        void SetBatchbooking(bool value);
        string GetTotalBetrag();
        int GetAnzahlBelege();
        string GetPain002(string pfad, string userVisum);
        string GetDebCamtKontoAuszug();
        bool GetCamtDateiUnique(string filename, string userVisum);
        int GetCamtStatus();
        void SetValutaHerkunft(string value);
        void SetLsvBuchung(int value);
        void SetLsvValuta(int value);
        void SetNameOfTempTable(string value);
        string GetCamtMsgId();
        void SetZahlungslaufId(int value);
        void SetZahlungOrLastSchriftEinzeln(bool value);
        void SetSource(string value);
    }

    /// <summary>
    /// The interface declares only read-write properties and imposes no checks, so string members
    /// may hold null or values of any length or format.
    /// </summary>
    public interface IFibPain001
    {
        int PostenId { get; set; }
        string BeguenstigterAdr1 { get; set; }
        string BeguenstigterAdr2 { get; set; }
        string BeguenstigterAdr3 { get; set; }
        string BeguenstigterAdr4 { get; set; }
        string PlzBeguenstigter { get; set; }
        string OrtBeguenstigster { get; set; }
        string LandBeguenstigster { get; set; }
        string Mitteilung1 { get; set; }
        string Mitteilung2 { get; set; }
        string Mitteilung3 { get; set; }
        string Mitteilung4 { get; set; }
        string EndBeguenstigterAdr1 { get; set; }
        string EndBeguenstigterAdr2 { get; set; }
        string EndBeguenstigterAdr3 { get; set; }
        string EndBeguenstigterAdr4 { get; set; }
        string EndBeguenstigterBankKtoNr { get; set; }
        string BelegNrFaktura { get; set; }
        string BelegNr { get; set; }
        /// <summary>
        /// Valuta and Netto are value types, so unlike the string members they cannot express "not
        /// set" with null.
        /// </summary>
        DateTime Valuta { get; set; }
        decimal Netto { get; set; }
        string KontoNr { get; set; }
        string Iban { get; set; }
        string BankClearingNr { get; set; }
        string ZahlungsArt { get; set; }
        string Teilnehmer { get; set; }
        string ReferenzNr { get; set; }
        string ReferenzNrPz { get; set; }
        string Sammelkonto { get; set; }
        int ZahlStelle { get; set; }
        int LaufId { get; set; }
        string Waehrungscode { get; set; }
        string Bic { get; set; }
        string Source { get; set; }
        string KreditorName { get; set; }
        string KreditorStrasse { get; set; }
        string KreditorHausNr { get; set; }
        string KreditorPlz { get; set; }
        string KreditorOrt { get; set; }
        string KreditorLand { get; set; }
    }

    /// <summary>
    /// It extends IFibPain001 with one more property, so an IFibPain008 record can be passed
    /// wherever an IFibPain001 is expected.
    /// </summary>
    public interface IFibPain008 : IFibPain001
    {
        string LaufNr { get; set; }
    }

    public interface IZahlStelle
    {
        string Absender1 { get; set; }
        string Absender2 { get; set; }
        string Absender3 { get; set; }
        string AbsenderOrt { get; set; }
        string AbsenderPlz { get; set; }
        string ArchivPfad { get; set; }
        string Art { get; set; }
        string Bez { get; set; }
        string BclNr { get; set; }
        string DateiName { get; set; }
        string DefaultBelegArt { get; set; }
        string Device { get; set; }
        string EsrCode { get; set; }
        string IbanKonto { get; set; }
        string Ident { get; set; }
        string KAbSender { get; set; }
        string KAuftragGeber { get; set; }
        string KontoNr { get; set; }
        string LastKonto { get; set; }
        string RefZeile { get; set; }
        string SchuldRefNr { get; set; }
        string TaxKonto { get; set; }
        string TbGmxSachGebieteIds { get; set; }
        string TeilNr { get; set; }
        string TeilNrBank { get; set; }
        string VAdresse1 { get; set; }
        string VAdresse2 { get; set; }
        string VAdresse3 { get; set; }
        string VAdresse4 { get; set; }
        string Visum { get; set; }
        string ZahlArt { get; set; }
        string ZahlSt { get; set; }
        string ZahlStCd { get; set; }
    }

    /// <summary>
    /// This is the top of a three-level status tree: one group record holds a list of
    /// payment-information records, and each of those holds a list of transaction records.
    /// </summary>
    public interface IFibPain002
    {
        string MessageId { get; set; }
        DateTime Herstellungsdatum { get; set; }
        string FinanzinstitutsName { get; set; }
        string FinanzinstitutsId { get; set; }
        IFibPain002GroupInf OrgnGrpInfAnsSts { get; set; }
        string DocumentName { get; set; }
    }

    public interface IFibPain002GroupInf
    {
        string OriginalMessageId { get; set; }
        string OriginalXsdSchema { get; set; }
        string GrpStatus { get; set; }
        string GrpStatusInformation { get; set; }
        string GrpZusatzInformation { get; set; }
        /// <summary>
        /// A List-typed setter lets the whole list be replaced. The interface does not ensure the
        /// list is non-null, so code that iterates it needs a null check.
        /// </summary>
        List<IFibPain002PmtInf> ListOfPmtInfs { get; set; }
    }

    public interface IFibPain002PmtInf
    {
        string OriginalPmtInfId { get; set; }
        string PmtInfStatus { get; set; }
        string PmtInfStatusInformationReason { get; set; }
        string PmtInfZusatzInformation { get; set; }
        List<IFibPain002Tx> ListOffibFibPain002Txs { get; set; }
    }

    public interface IFibPain002Tx
    {
        string TxStatusId { get; set; }
        string OriginalTxInfId { get; set; }
        string OriginalEnd2EndId { get; set; }
        string TxStatus { get; set; }
        string TxStatusInformationReason { get; set; }
        string TxZusatzInformation { get; set; }
        string TxOriginalTxReference { get; set; }
    }

    public interface IDebZahlung
    {
    }

    public interface IDebBadLsv
    {
        DateTime FaelligkeitsDatum { get; set; }
        string AuftragsNr { get; set; }
        string TransLaufNr { get; set; }
        decimal Preise { get; set; }
        string RueckWeisBuchGrund { get; set; }
        int Status { get; set; }
        string Name { get; set; }
        string IbanKonto { get; set; }
        string Mitteilung1 { get; set; }
        string Mitteilung2 { get; set; }
        string Mitteilung3 { get; set; }
        string Mitteilung4 { get; set; }
        DateTime ValutaDatum { get; set; }
        string EsrKundenNr { get; set; }
        DateTime BuchDat { get; set; }
        int DebPostenId { get; set; }
        decimal Betrag { get; set; }
    }

    /// <summary>
    /// Its DateTime properties are non-nullable, so an implementation holds some value for each
    /// even when the source has no such date.
    /// </summary>
    public interface IDebEsrZahlung
    {
        decimal Betrag { get; set; }
        int FileGroup { get; set; }
        int RecordArt { get; set; }
        DateTime VerabeitungsDatum { get; set; }
        DateTime EinzahlungsDatum { get; set; }
        DateTime Gutschriftsdatum { get; set; }
        string BuchText { get; set; }
        string AufgabeRef { get; set; }
        string TeilnehmerNr { get; set; }
        string ReferenzZeile { get; set; }
        string MikroFilm { get; set; }
        string DbtName { get; set; }
        string DbtStrasse { get; set; }
        string DbtHausNr { get; set; }
        string DbtPlz { get; set; }
        string DbtOrt { get; set; }
        string DbtLand { get; set; }
        string DebtAdressLine { get; set; }
    }
}
