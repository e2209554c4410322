/*
 * Output size choices with explicit numbers, which BillFormat casts straight into the library's
 * output size.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("2AF348C6-B958-432A-9837-C0F328F46D54")]
    [ComVisible(true)]
    public enum OutputSize {
        QrBillOnly = 0,
        A4PortraitSheet = 1,
        QrCodeOnly = 2,
        QrBillExtraSpace = 3,
        QrCodeWithQuietZone = 4,
        PaymentPartOnly = 5
    }
}
