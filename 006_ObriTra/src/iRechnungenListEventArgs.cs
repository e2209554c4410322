/*
 * A COM-visible list of RechnungItem, read whole, by index through Res, or sized through
 * ResultSize.
 */
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("2B65D036-6899-4B12-BC9B-3B43557D1D51")]
    public interface iRechnungenListEventArgs
    {
        RechnungItem[] Result { get; }
        RechnungItem Res(int index);
        int ResultSize { get; }
    }
}
