/*
 * Graphics formats, cast by number into the library's graphics format.
 */
using System;
using System.Runtime.InteropServices;


namespace Dialog.QrBill {
    [Guid("75D3C9F3-7666-46B5-9267-560AAAC66220")]
    [ComVisible(true)]
    public enum GraphicsFormat {
        SVG,
        PNG,
        PDF,
    }
}
