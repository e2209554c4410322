/*
 * A choice between saving output to a file or to a string.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("B488E8AF-E47A-427C-89B5-9E4904D135E0")]
    [ComVisible(true)]
    public enum OutputDefinition {
        SaveToFile,
        SaveToString,
    }
}
