/*
 * Collects tax-invoice data and its instalments from COM callers and converts them into the
 * business model's SteuerRechnung. Callers set the properties and add rates with AddRate, then
 * call GetInternalSteuerRechnung, which copies each scalar property and turns every stored rate
 * into a new model Rate in insertion order. The result shares no rate objects with this class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Dialog.Business.ERechnung.Model;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("70B43A92-21E4-42D3-AE12-E9D75873A0C2")]
    [ClassInterface(ClassInterfaceType.None)]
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
        /// Private so rates enter only through AddRate; readonly keeps the same list for the
        /// object's lifetime.
        /// </summary>
        private readonly List<IRate> _rateList = new List<IRate>();

        public IRate[] Raten
        {
            // Returns a fresh array on every read, so changes to it don't reach the stored list.
            get { return _rateList.ToArray(); }
        }

        public void AddRate(IRate Rate)
        {
            _rateList.Add(Rate);
        }

        public Dialog.Business.ERechnung.Model.ISteuerRechnung GetInternalSteuerRechnung()
        {
            return new global::Dialog.Business.ERechnung.Model.SteuerRechnung
            {
                SteuerObjektId = SteuerObjektId,
                DmsFileId = DmsFileId,
                ConnectionStringToFileDB = ConnectionStringToFileDB,
                Betrag = Betrag,
                BetragtUeberschreibbar = BetragtUeberschreibbar,
                Von = Von,
                Bis = Bis,
                RefNr = RefNr,
                Betreff = Betreff,
                Datum = Datum,
                Valuta = Valuta,
                Raten = GetInternalRaten()
            };
        }

        private global::Dialog.Business.ERechnung.Model.IRate[] GetInternalRaten()
        {
            if (Raten == null)
            {
                return null;
            }

            var list = new List<global::Dialog.Business.ERechnung.Model.IRate>();
            // Copies only Betrag, Valuta and Bezeichnung from each rate, so every added rate must
            // be non-null by this point.
            foreach (var rate in Raten)
            {
                list.Add(new global::Dialog.Business.ERechnung.Model.Rate
                {
                    Betrag = rate.Betrag,
                    Valuta = rate.Valuta,
                    Bezeichnung = rate.Bezeichnung
                });
            }

            return list.ToArray();
        }
    }
}
