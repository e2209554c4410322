/*
 * Character sets a bill may use, cast by number into the library's character sets.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("5A793136-ED45-4678-B394-521D77AF0F41")]
    [ComVisible(true)]
    public enum CharacterSet
    {
        Latin1Subset,
        ExtendedLatin,
        FullUnicode
    }
}
