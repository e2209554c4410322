/*
 * File kinds an output may take: SVG, PDF, EMF or PNG.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("7CA34D89-63FD-49D1-BAAD-C178F9F41032")]
    [ComVisible(true)]
    public enum FileType {
        Svg,
        Pdf,
        Emf,
        Png,
    }
}
