/*
 * Declares an internal class T with only an empty public constructor.
 */
#region Using Directives
using System.Xml.XPath;
using System.Xml.Schema;

#endregion


namespace MilaDor.Program
{
    class T
    {
        public T() { }
    }
}
