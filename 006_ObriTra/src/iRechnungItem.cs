/*
 * A COM-visible bill entry holding biller and transaction ids, a delivery date and a file type,
 * all writable.
 */
using System;
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("F4A3BD85-9D49-42A9-A43D-D01C552DA4AD")]
    public interface iRechnungItem
    {
        string BillerID { get; set; }
        string TransactionID { get; set; }
        DateTime DeliveryDate { get; set; }
        string FileType { get; set; }
    }
}
