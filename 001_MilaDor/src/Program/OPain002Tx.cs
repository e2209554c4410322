/*
 * Innermost record implementing IFibPain002Tx, one per entry in a payment record's transaction
 * list; it holds only strings and does no checks, so null or empty values are kept exactly as set.
 */
using System.Xml.Serialization;
using MilaDor.Interface;

namespace MilaDor.Program
{
    public class OPain002Tx : IFibPain002Tx
    {
        #region Properties
        public string TxStatusId { get; set; }
        public string OriginalTxInfId { get; set; }
        public string OriginalEnd2EndId { get;  set; }
        public string TxStatus { get; set; }
        public string TxStatusInformation { get; set; }
        public string TxStatusInformationReason { get; set; }
        public string TxZusatzInformation { get; set; }
        public string TxOriginalTxReference { get; set; }
        #endregion
    }
}
