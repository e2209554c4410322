#region Using Directives
using System.Xml.XPath;
using System.Xml.Schema;

#endregion

using MilaDor.Iso20022.SEPA;
using MilaDor.Iso20022.SIC;
using MilaDor.Iso20022.ESR;
using MilaDor.Iso20022.SALA;
using D_Gmx_SQL;

namespace MilaDor.Program
{
    class T
    {
        public T() { }
    }
}
