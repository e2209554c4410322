/*
 * Holds the data of one direct-debit record behind the IDebBadLsv and IDebZahlung interfaces as
 * plain auto-properties, with no validation or logic; other code sets and reads the values
 * directly.
 */
using MilaDor.Interface;
using System;

namespace MilaDor.Program
{
    /// <summary>
    /// Until assigned, string members are null, DateTime members are DateTime.MinValue and numeric
    /// members are 0. Any reader that calls string methods needs those strings set first.
    /// </summary>
    public class oDebBadLsv : IDebBadLsv, IDebZahlung
    {
        public DateTime FaelligkeitsDatum
        {
            get;
            set;
        }

        public string AuftragsNr
        {
            get;
            set;
        }

        public string TransLaufNr
        {
            get;
            set;
        }

        public decimal Preise
        {
            get;
            set;
        }

        public string RueckWeisBuchGrund
        {
            get;
            set;
        }

        public int Status
        {
            get;
            set;
        }

        public int DebBadLsvId
        {
            get;
            set;
        }

        public string Name
        {
            get;
            set;
        }

        public string IbanKonto
        {
            get;
            set;
        }

        public string Mitteilung1
        {
            get;
            set;
        }

        public string Mitteilung2
        {
            get;
            set;
        }

        public string Mitteilung3
        {
            get;
            set;
        }

        public string Mitteilung4
        {
            get;
            set;
        }

        public DateTime ValutaDatum
        {
            get;
            set;
        }

        public string EsrKundenNr
        {
            get;
            set;
        }

        public DateTime BuchDat
        {
            get;
            set;
        }

        public int DebPostenId
        {
            get;
            set;
        }

        public decimal Betrag
        {
            get;
            set;
        }

        /// <summary>
        /// The debtor's name and address parts are stored separately here, while DebtAdressLine
        /// holds an address as a single string.
        /// </summary>
        public string DbtName
        {
            get;
            set;
        }

        public string DbtStrasse
        {
            get;
            set;
        }

        public string DbtHausNr
        {
            get;
            set;
        }

        public string DbtPlz
        {
            get;
            set;
        }

        public string DbtOrt
        {
            get;
            set;
        }

        public string DbtLand
        {
            get;
            set;
        }

        public string DebtAdressLine
        {
            get;
            set;
        }
    }
}
