/*
 * The dual COM entry point for generating, drawing and validating bills. Its helpers convert SVG
 * to EMF or PNG, move bytes to and from Base64 or a file, and turn Base64 images into GDI metafile
 * handles or draw them onto a device context.
 */
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("BB6A5215-6927-4150-8770-047B63084D6B")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IQrBill {
        byte[] Generate(IBill bill);
        byte[] Draw(IBill bill, double width, double height, int resolution);
        ValidationResult Validate(IBill bill);
        byte[] SvgToEmf(ref byte[] svg);
        byte[] SvgToPng(ref byte[] svg, int desiredWith);
        string BytesToBase64(ref byte[] bytes);
        void SaveBytes(ref byte[] bytes, string filename);
        IntPtr GetMetafile(string base64);
        byte[] Base64ToBytes(string base64);
        IntPtr GetMetafileFromPng(string base64, int resolution);
        void PlayMetafile(IntPtr hdc, int left, int top, int right, int bottom, string base64, bool proportional, int resolution, double factor);
        string LibraryVersion();
    }
}
