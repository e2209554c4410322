/*
 * Wraps an array of RechnungItem results for COM callers, giving a copy of the whole array, one
 * element by index, and the element count.
 */
using System;
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("FF362167-6EDD-4EB0-963A-BD1B73C5DD14")]
    [ClassInterface(ClassInterfaceType.None)]
    public class RechnungenListEventArgs : iRechnungenListEventArgs
    {
        #region Private Member-Variables.
        private RechnungItem[] _results;
        #endregion

        public RechnungenListEventArgs()
        {
        }

        public RechnungenListEventArgs(RechnungItem[] results)
        {
            this._results = results;
        }

        public RechnungItem[] Result
        {
            // Array.Clone makes a shallow copy, so callers can't replace entries in the stored
            // array but share the same items.
            get { return this._results.Clone() as RechnungItem[]; }
        }

        public RechnungItem Res(int index)
        {       
            return Result[index];
        }
        
        public int ResultSize
        {
            get { return _results.Length; }
        }
    }
}
