/*
 * A COM-visible tax bill that a client fills property by property and extends one instalment at a
 * time with AddRate. Raten reads the instalments back, and GetInternalSteuerRechnung returns the
 * bill as the Dialog.Business ERechnung model type. IComInterop.CreateNewXmlFileSte accepts this
 * interface.
 */
using System;
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("1DDF3E32-94E7-4737-B578-EA92D9CC4340")]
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
        IRate[] Raten { get; }
        void AddRate(IRate Rate);
        Dialog.Business.ERechnung.Model.ISteuerRechnung GetInternalSteuerRechnung();
    }
}
