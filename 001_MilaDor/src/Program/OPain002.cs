/*
 * Plain data holder implementing IFibPain002: a message id, a creation DateTime, institution name
 * and id, a document name, and one nested IFibPain002GroupInf group record.
 */
using System;
using System.Xml.Serialization;
using MilaDor.Interface;

namespace MilaDor.Program
{
    public class OPain002 : IFibPain002
    {
        #region Properties
        public string MessageId { get; set; }
        public DateTime Herstellungsdatum { get; set; }
        public string FinanzinstitutsName { get; set; }
        public string FinanzinstitutsId { get; set; }
        public IFibPain002GroupInf OrgnGrpInfAnsSts { get; set; }
        public string DocumentName { get; set; }
        #endregion
    }
}
