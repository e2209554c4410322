/*
 * The dual COM interface for a bill. InternalBill is hidden from COM and is what QrBill hands to
 * the library. Amount and IsAmountSpecified together express an optional amount.
 */
using System;
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("2E922979-7CB3-473A-AC1D-3FA121172741")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IBill {
        [ComVisible(false)]
        Codecrete.SwissQRBill.Generator.Bill InternalBill { get; }

        string Account { get; set; }
        string BillInformation { get; set; }
        string UnstructuredMessage { get; set; }

        QrBillStandardVersion Version { get; set; }
        double Amount { get; set; }
        bool IsAmountSpecified { get; set; }
        string Currency { get; set; }
        IBillFormat Format { get; set; }
        IAddress Creditor { get; set; }
        string Reference { get; set; }
        IAddress Debtor { get; set; }
        CharacterSet CharacterSet { get; set; }
    }
}
