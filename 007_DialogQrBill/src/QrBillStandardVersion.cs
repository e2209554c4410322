/*
 * Bill standard versions, currently a single member, cast by number to the library's version.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("64E0446C-ED63-414F-B07B-E22C79B6D86B")]
    [ComVisible(true)]
    public enum QrBillStandardVersion {
        V2_0
    }
}
