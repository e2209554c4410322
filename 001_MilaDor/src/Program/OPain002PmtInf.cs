/*
 * Payment-level record implementing IFibPain002PmtInf, between the group record and the
 * transactions: original id, a status with three text fields, and ListOffibFibPain002Txs for
 * transaction records, null until a caller assigns it.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using MilaDor.Interface;

namespace MilaDor.Program
{
    public class OPain002PmtInf : IFibPain002PmtInf
    {

        #region Properties
        public string OriginalPmtInfId { get;  set; }
        public string PmtInfStatus { get;  set; }
        public string PmtInfStatusInformation { get;  set; }
        public string PmtInfStatusInformationReason { get;  set; }
        public string PmtInfZusatzInformation { get;  set; }
        public List<IFibPain002Tx> ListOffibFibPain002Txs { get;  set; }
        #endregion
    }
}
