/*
 * The dual COM interface for output layout settings. InternalBillFormat is hidden from COM and is
 * what Bill stores when a format is assigned.
 */
using System;
using System.Runtime.InteropServices;
using Codecrete.SwissQRBill.Generator;

namespace Dialog.QrBill {
    [Guid("E44C0531-DEC7-43F8-AB61-5551867F7146")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IBillFormat {
        [ComVisible(false)]
        Codecrete.SwissQRBill.Generator.BillFormat InternalBillFormat { get; }
        OutputSize OutputSize { get; set; }
        Language Language { get; set; }
        SeparatorType SeparatorType { get; set; }
        string FontFamily { get; set; }
        int Resolution { get; set; }
        GraphicsFormat GraphicsFormat { get; set; }
    }
}
