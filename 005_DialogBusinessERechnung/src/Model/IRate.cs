/*
 * One entry of ISteuerRechnung.Raten: amount, Valuta date and Bezeichnung.
 */
using System;

namespace Dialog.Business.ERechnung.Model
{
	public interface IRate
	{
		double Betrag { get; set; }

		DateTime Valuta { get; set; }

		string Bezeichnung { get; set; }
	}
}
