/*
 * Exception type used throughout the pain processing that can carry an IFibPain001 and exposes the
 * message of the innermost exception in a chain.
 */
using MilaDor.Interface;
using System;

namespace MilaDor.Program
{
    public class LannetorIsoException : ApplicationException
    {
        private IFibPain001 fibPain001;
        public IFibPain001 FibPain
        {
            get
            {
                // Falls back through the inner exception chain, so when wrappers carry no
                // IFibPain001, the innermost one's value surfaces.
                if (fibPain001 != null) return fibPain001;
                LannetorIsoException lannetorIsoEx = InnerException as LannetorIsoException;
                if (lannetorIsoEx != null)
                {
                    return lannetorIsoEx.FibPain;
                }
                return null;
            }
        }

        public string InnerTxt
        {
            get
            {
                // Recurses down the chain: the deepest LannetorIsoException's message is returned,
                // or the message of the first inner exception of another type.
                LannetorIsoException lannetorIsoEx = InnerException as LannetorIsoException;
                if (lannetorIsoEx != null)
                {
                    return lannetorIsoEx.InnerTxt ?? lannetorIsoEx.Message;
                }
                return InnerException != null ? InnerException.Message : null;
            }
        }
        public LannetorIsoException(string Meldung, Exception innerEx = null, IFibPain001 fibPain001 = null)
        : base(Meldung, innerEx)
        {
            this.fibPain001 = fibPain001;
        }

        public string Meldung
        {
            get { return Message; }
        }


    }
}
