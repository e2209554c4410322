/*
 * A COM-visible payment instalment, made of an amount, a value date and a label, in the form that
 * ISteuerRechnung.AddRate takes.
 */
using System;
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("6B4E8691-3F2D-46C4-B374-0A1F7B97BB9A")]
    public interface IRate
    {
        double Betrag { get; set; }
        DateTime Valuta { get; set; }
        string Bezeichnung { get; set; }
    }
}
