/*
 * Group-level record implementing IFibPain002GroupInf: original message id and schema, a status
 * with two text fields, and ListOfPmtInfs for the nested payment records, which stays null until
 * assigned.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using MilaDor.Interface;

namespace MilaDor.Program
{
    public class OPain002GrpInf : IFibPain002GroupInf
    {

        #region Properties
        public string OriginalMessageId { get; set; }
        public string OriginalXsdSchema { get;  set; }
        public string GrpStatus { get; set; }
        public string GrpStatusInformation { get; set; }
        public string GrpZusatzInformation { get; set; }
        public List<IFibPain002PmtInf> ListOfPmtInfs { get;  set; }
        #endregion
    }
}
