/*
 * Severity of a validation message, cast by number to the library's type.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("6B2E4464-5717-4E35-A3A8-B3069893676C")]
    [ComVisible(true)]
    public enum MessageType {
        Warning,
        Error,
    }
}
