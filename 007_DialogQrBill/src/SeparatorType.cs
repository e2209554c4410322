/*
 * Separator line styles, converted into the library's separator type by numeric cast in
 * BillFormat.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("6940B6D5-E6B0-457C-B073-561C5C324A0A")]
    [ComVisible(true)]
    public enum SeparatorType {
        None,
        SolidLine,
        SolidLineWithScissors,
        DashedLine,
        DashedLineWithScissors,
        DottedLine,
        DottedLineWithScissors,
    }
}
