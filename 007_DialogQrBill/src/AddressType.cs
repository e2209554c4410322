/*
 * Declares a COM-visible enum with a fixed GUID; members are numbered 0 through 3.
 */
using System;
using System.Runtime.InteropServices;


namespace Dialog.QrBill {
    [Guid("1E76F5F0-D6C9-4B08-B2F3-C684D78509D5")]
    [ComVisible(true)]
    public enum AddressType {
        /// <summary>
        /// Value 0, so unassigned fields default to this member.
        /// </summary>
        Undetermined,
        Structured,
        CombinedElements,
        Conflicting
    }
}
