/*
 * Implements IRate as a plain holder of three settable values: Betrag, Valuta and Bezeichnung.
 */
using System;

namespace Dialog.Business.ERechnung.Model
{
	public class Rate : IRate
	{
		public double Betrag { get; set; }

		public DateTime Valuta { get; set; }

		public string Bezeichnung { get; set; }
	}
}
