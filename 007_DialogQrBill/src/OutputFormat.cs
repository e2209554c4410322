/*
 * A choice between raw byte output and Base64 text output.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("2188D204-6CA0-41B4-8950-0C65D508525C")]
    [ComVisible(true)]
    public enum OutputFormat {
        Raw,
        Base64
    }
}
