/*
 * Holds one instalment's amount, value date and label as a COM-visible object with freely settable
 * properties.
 */
using System;
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("B9AEBCD7-F006-44DE-8E30-ADD3DC2D436B")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rate : IRate
    {
        public double Betrag { get; set; }
        public DateTime Valuta { get; set; }
        public string Bezeichnung { get; set; }
        public Rate()
        { }
    }
}
