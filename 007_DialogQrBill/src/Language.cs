/*
 * Bill text languages, cast by number into the library's language values.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("0044A6AB-CA25-4DA5-98AB-57B927C89ED8")]
    [ComVisible(true)]
    public enum Language {
        DE,
        FR,
        IT,
        RM,
        EN,
    }
}
