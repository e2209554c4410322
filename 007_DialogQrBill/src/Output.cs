/*
 * Converts images into the forms COM callers need: SVG bytes into EMF or PNG bytes through the Svg
 * library and GDI+, and Base64 images into GDI metafile or bitmap handles. It can also draw a
 * Base64 raster image directly onto a caller's device context. All methods are static and share no
 * state, and QrBill forwards to them. Base64 input is decoded with Convert.FromBase64String, which
 * throws on malformed text.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Svg;

namespace Dialog.QrBill {
    public class Output {
        public static IntPtr GetMetafile(string base64) {
            Metafile metafile = new Metafile(new MemoryStream(Convert.FromBase64String(base64)));
            // GetHenhmetafile hands the GDI handle to the caller, after which the Metafile object
            // can no longer be used.
            return metafile.GetHenhmetafile();
        }


        public static bool PlayMetaFile(IntPtr hdc, int left, int top, int right,
            int bottom, string base64, bool proportional, int resolution, double factor) {
            // Despite the method's name, the data is loaded as a raster Bitmap and drawn into the
            // target box. The method always returns true.
            var bitmap = new Bitmap(new MemoryStream(Convert.FromBase64String(base64)));
            bitmap.SetResolution(resolution, resolution);
            int width = right - left;
            int height = bottom - top;

            // Fits the image inside the box while keeping its aspect ratio, using the smaller
            // scale factor. Example: a 200x100 box and a 400x400 bitmap give 0.5 and 0.25, so the
            // drawn size is 100x100.
            if (proportional) {
                var scalingWidth = width / (double)bitmap.Size.Width;
                var scalingHeight = height / (double)bitmap.Size.Height;

                if (scalingWidth > scalingHeight) {
                    width = (int)(bitmap.Size.Width * scalingHeight);
                    height = (int)(bitmap.Size.Height * scalingHeight);
                } else {
                    width = (int)(bitmap.Size.Width * scalingWidth);
                    height = (int)(bitmap.Size.Height * scalingWidth);
                }
            }

            // The factor scales the size and the top-left origin after the box has been measured,
            // so right and bottom are not scaled separately. With factor 2, a 100x100 image at
            // (10,20) becomes 200x200 at (20,40).
            width = (int)(width * factor);
            height = (int)(height * factor);
            left = (int)(left * factor);
            top = (int)(top * factor);

            var target = new Rectangle {
                X = left,
                Y = top,
                Height = height,
                Width = width
            };

            // set origin of destination bitmap buffer at upper left corner
            using (var destinationGraphics = Graphics.FromHdc(hdc)) {
                // The whole bitmap, in pixels, is stretched into the target rectangle.
                destinationGraphics.DrawImage(bitmap, target,
                0, 0, bitmap.Size.Width, bitmap.Size.Height,
                GraphicsUnit.Pixel,
                new ImageAttributes());
            }

            return true;
        }


        //Convert PNG to EMF
        public static IntPtr GetMetaFileFromPng(string base64, int resolution) {
            Bitmap bitmap = new Bitmap(new MemoryStream(Convert.FromBase64String(base64)));
            // The resolution is set before recording so the metafile frame uses the requested DPI.
            bitmap.SetResolution(resolution, resolution);
            Metafile metafile = null;
            var memoryStream = new MemoryStream();
            var frameRect = new RectangleF(0, 0, bitmap.Width, bitmap.Height);

            using (var graphics = Graphics.FromImage(bitmap)) {
                // The bitmap's device context serves only as the reference device for the new
                // metafile. It is released before anything draws through that Graphics.
                var hDc = graphics.GetHdc();
                metafile = new Metafile(memoryStream, hDc, frameRect, MetafileFrameUnit.Pixel);
                graphics.ReleaseHdc(hDc);
            }
            // Drawing the bitmap into the metafile's Graphics records it, and disposing that
            // Graphics ends the recording before the handle is taken.
            using (var graphics = Graphics.FromImage(metafile)) {
                graphics.DrawImage(bitmap, 0, 0);
            }

            return metafile.GetHenhmetafile();
        }


        //Convert SVG to EMF
        public static byte[] SvgToEmf(ref byte[] svg) {
            // The SVG bytes are read as UTF-8 text before parsing.
            var svgXml = System.Text.Encoding.UTF8.GetString(svg);
            var svgDocument = SvgDocument.FromSvg<SvgDocument>(svgXml);

            using (var memoryStream = new MemoryStream()) {
                // A Graphics for the screen, from a null window handle, supplies the reference
                // device context for the metafile.
                using (var graphicsSrc = Graphics.FromHwndInternal(IntPtr.Zero)) {
                    using (var metafile = new Metafile(memoryStream, graphicsSrc.GetHdc())) {
                        using (var graphics = Graphics.FromImage(metafile)) {
                            svgDocument.Draw(graphics);
                        }
                    }

                    // The stream is read only after the drawing Graphics and the metafile have
                    // been disposed, which completes the EMF data.
                    return memoryStream.GetBuffer();
                }
            }
        }


        //Convert SVG to PNG
        public static byte[] SvgToPng(ref byte[] svg, int desiredWith) {
            var svgXml = System.Text.Encoding.UTF8.GetString(svg);
            var svgDocument = SvgDocument.FromSvg<SvgDocument>(svgXml);


            // The SVG's declared size is truncated to integers, and height is scaled by the same
            // ratio as width. Example: 210x105 with desiredWith 840 gives a ratio of 4.0 and a
            // height of 420.
            int width = (int)svgDocument.Width.Value;
            int height = (int)svgDocument.Height.Value;
            var multi = (double)desiredWith / width;
            height = Convert.ToInt32(height * multi);

            // Create a bitmap with white background:
            var bitmap = new Bitmap(desiredWith, height, PixelFormat.Format24bppRgb);

            // A 24-bit bitmap has no alpha channel, so areas the SVG leaves empty end up white
            // here rather than black.
            using (var graphics = Graphics.FromImage(bitmap)) {
                var rect = new Rectangle(0, 0, desiredWith, height);
                graphics.FillRectangle(Brushes.White, rect);
            }

            // The document is resized to the bitmap's size so Draw fills the whole target.
            svgDocument.Width = desiredWith;
            svgDocument.Height = height;

            svgDocument.Draw(bitmap);

            var converter = new ImageConverter();
            return (byte[])converter.ConvertTo(bitmap, typeof(byte[]));
        }


        public static IntPtr GetBitmap(string base64) {
            using (var ms = new MemoryStream(Convert.FromBase64String(base64))) {
                // GetHbitmap paints transparent pixels over white, and the handle is created
                // before the stream is closed.
                return new Bitmap(ms).GetHbitmap(Color.White);
            }
        }
    }
}
