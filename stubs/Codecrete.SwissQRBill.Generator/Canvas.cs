// Replacement for the unserved Codecrete.SwissQRBill.Generator library: the three outputs of GraphicsFormat,
// SVG (text), PNG (System.Drawing raster at BillFormat.Resolution) and PDF (PDFsharp). Units are mm, font sizes pt.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

namespace Codecrete.SwissQRBill.Generator
{
    internal interface ICanvas
    {
        /// <summary>Text with its baseline starting at (x, y).</summary>
        void Text(double x, double y, string text, double sizePt, bool bold);
        void Rect(double x, double y, double w, double h, bool black);
        void Line(double x1, double y1, double x2, double y2, double widthPt, SeparatorType style);
        void Circle(double cx, double cy, double r, double widthPt);
        byte[] Finish();
    }

    internal static class CanvasStyle
    {
        /// <summary>Dash pattern in multiples of the line width, or null for a solid line.</summary>
        internal static double[] Pattern(SeparatorType t) =>
            t == SeparatorType.DashedLine || t == SeparatorType.DashedLineWithScissors ? new[] { 8.0, 4.0 }
            : t == SeparatorType.DottedLine || t == SeparatorType.DottedLineWithScissors ? new[] { 1.0, 3.0 } : null;

        internal static string[] Families(string fontFamily) =>
            (fontFamily ?? "").Split(',').Select(f => f.Trim(' ', '"', '\'')).Where(f => f.Length > 0).ToArray();
    }

    internal class SvgCanvas : ICanvas
    {
        private readonly StringBuilder _sb = new StringBuilder();
        private readonly string _font;

        internal SvgCanvas(double w, double h, string fontFamily)
        {
            _font = SecurityElement.Escape(fontFamily);
            _sb.Append($"<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<svg xmlns=\"http://www.w3.org/2000/svg\" version=\"1.1\" width=\"{N(w)}mm\" height=\"{N(h)}mm\" viewBox=\"0 0 {N(w)} {N(h)}\">\n");
            _sb.Append($"<rect x=\"0\" y=\"0\" width=\"{N(w)}\" height=\"{N(h)}\" fill=\"#fff\"/>\n");
        }

        private static string N(double v) => v.ToString("0.###", CultureInfo.InvariantCulture);

        public void Text(double x, double y, string text, double sizePt, bool bold) =>
            _sb.Append($"<text x=\"{N(x)}\" y=\"{N(y)}\" font-family=\"{_font}\" font-size=\"{N(sizePt * Layout.PtMm)}\"{(bold ? " font-weight=\"bold\"" : "")} fill=\"#000\">{SecurityElement.Escape(text)}</text>\n");

        public void Rect(double x, double y, double w, double h, bool black) =>
            _sb.Append($"<rect x=\"{N(x)}\" y=\"{N(y)}\" width=\"{N(w)}\" height=\"{N(h)}\" fill=\"{(black ? "#000" : "#fff")}\"/>\n");

        public void Line(double x1, double y1, double x2, double y2, double widthPt, SeparatorType style)
        {
            var dash = CanvasStyle.Pattern(style);
            var w = widthPt * Layout.PtMm;
            _sb.Append($"<line x1=\"{N(x1)}\" y1=\"{N(y1)}\" x2=\"{N(x2)}\" y2=\"{N(y2)}\" stroke=\"#000\" stroke-width=\"{N(w)}\"")
               .Append(dash == null ? "" : $" stroke-dasharray=\"{string.Join(" ", dash.Select(d => N(d * w)))}\"").Append("/>\n");
        }

        public void Circle(double cx, double cy, double r, double widthPt) =>
            _sb.Append($"<circle cx=\"{N(cx)}\" cy=\"{N(cy)}\" r=\"{N(r)}\" fill=\"none\" stroke=\"#000\" stroke-width=\"{N(widthPt * Layout.PtMm)}\"/>\n");

        public byte[] Finish() => Encoding.UTF8.GetBytes(_sb.Append("</svg>\n").ToString());
    }

    internal class PngCanvas : ICanvas
    {
        private readonly Bitmap _bitmap;
        private readonly Graphics _g;
        private readonly double _k; // pixels per mm
        private readonly FontFamily _family;

        internal PngCanvas(double w, double h, int resolution, string fontFamily)
        {
            _k = resolution / 25.4;
            _bitmap = new Bitmap((int)Math.Round(w * _k), (int)Math.Round(h * _k), PixelFormat.Format24bppRgb);
            _bitmap.SetResolution(resolution, resolution);
            _g = Graphics.FromImage(_bitmap);
            _g.Clear(Color.White);
            _g.TextRenderingHint = TextRenderingHint.AntiAlias;
            _family = CanvasStyle.Families(fontFamily).Select(TryFamily).FirstOrDefault(f => f != null) ?? FontFamily.GenericSansSerif;
        }

        private static FontFamily TryFamily(string name)
        {
            try { return new FontFamily(name); } catch (ArgumentException) { return null; }
        }

        private float P(double mm) => (float)(mm * _k);

        public void Text(double x, double y, string text, double sizePt, bool bold)
        {
            var style = bold && _family.IsStyleAvailable(FontStyle.Bold) ? FontStyle.Bold : FontStyle.Regular;
            using (var font = new Font(_family, P(sizePt * Layout.PtMm), style, GraphicsUnit.Pixel))
            {
                var ascent = font.Size * _family.GetCellAscent(style) / _family.GetEmHeight(style);
                _g.DrawString(text, font, Brushes.Black, P(x), P(y) - ascent, StringFormat.GenericTypographic);
            }
        }

        public void Rect(double x, double y, double w, double h, bool black)
        {
            // whole pixels, so that the modules of the QR code stay sharp
            int x0 = (int)Math.Round(x * _k), y0 = (int)Math.Round(y * _k);
            _g.FillRectangle(black ? Brushes.Black : Brushes.White, x0, y0, (int)Math.Round((x + w) * _k) - x0, (int)Math.Round((y + h) * _k) - y0);
        }

        public void Line(double x1, double y1, double x2, double y2, double widthPt, SeparatorType style)
        {
            using (var pen = new Pen(Color.Black, Math.Max(1f, P(widthPt * Layout.PtMm))))
            {
                var dash = CanvasStyle.Pattern(style);
                if (dash != null) pen.DashPattern = dash.Select(d => (float)d).ToArray();
                _g.DrawLine(pen, P(x1), P(y1), P(x2), P(y2));
            }
        }

        public void Circle(double cx, double cy, double r, double widthPt)
        {
            using (var pen = new Pen(Color.Black, Math.Max(1f, P(widthPt * Layout.PtMm))))
            {
                _g.SmoothingMode = SmoothingMode.AntiAlias;
                _g.DrawEllipse(pen, P(cx - r), P(cy - r), P(2 * r), P(2 * r));
                _g.SmoothingMode = SmoothingMode.None;
            }
        }

        public byte[] Finish()
        {
            _g.Dispose();
            using (_bitmap)
            using (var ms = new MemoryStream())
            {
                _bitmap.Save(ms, ImageFormat.Png);
                return ms.ToArray();
            }
        }
    }

    internal class PdfCanvas : ICanvas
    {
        private const double Pt = 72 / 25.4; // points per mm
        private readonly PdfDocument _doc = new PdfDocument();
        private readonly XGraphics _g;
        private readonly string _family;

        internal PdfCanvas(double w, double h, string fontFamily)
        {
            FontFiles.Install();
            _family = CanvasStyle.Families(fontFamily).FirstOrDefault() ?? "Helvetica";
            var page = _doc.AddPage();
            page.Width = XUnit.FromMillimeter(w);
            page.Height = XUnit.FromMillimeter(h);
            _g = XGraphics.FromPdfPage(page);
        }

        public void Text(double x, double y, string text, double sizePt, bool bold) =>
            _g.DrawString(text, new XFont(_family, sizePt, bold ? XFontStyleEx.Bold : XFontStyleEx.Regular), XBrushes.Black, x * Pt, y * Pt, XStringFormats.BaseLineLeft);

        public void Rect(double x, double y, double w, double h, bool black) =>
            _g.DrawRectangle(black ? XBrushes.Black : XBrushes.White, x * Pt, y * Pt, w * Pt, h * Pt);

        public void Line(double x1, double y1, double x2, double y2, double widthPt, SeparatorType style)
        {
            var pen = new XPen(XColors.Black, widthPt);
            var dash = CanvasStyle.Pattern(style);
            if (dash != null) pen.DashPattern = dash;
            _g.DrawLine(pen, x1 * Pt, y1 * Pt, x2 * Pt, y2 * Pt);
        }

        public void Circle(double cx, double cy, double r, double widthPt) =>
            _g.DrawEllipse(new XPen(XColors.Black, widthPt), (cx - r) * Pt, (cy - r) * Pt, 2 * r * Pt, 2 * r * Pt);

        public byte[] Finish()
        {
            _g.Dispose();
            using (var ms = new MemoryStream())
            {
                _doc.Save(ms);
                return ms.ToArray();
            }
        }
    }

    /// <summary>Font files for PDFsharp, which finds no system fonts of its own outside Windows: any family
    /// is drawn with the first sans-serif font found (Arial on Windows, Liberation Sans or DejaVu Sans).</summary>
    internal class FontFiles : IFontResolver
    {
        private static readonly string[] Regular = { @"C:\Windows\Fonts\arial.ttf", "/usr/share/fonts/truetype/liberation/LiberationSans-Regular.ttf", "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf" };
        private static readonly string[] Bold = { @"C:\Windows\Fonts\arialbd.ttf", "/usr/share/fonts/truetype/liberation/LiberationSans-Bold.ttf", "/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf" };
        private static readonly object Lock = new object();

        internal static void Install()
        {
            lock (Lock)
                if (GlobalFontSettings.FallbackFontResolver == null) GlobalFontSettings.FallbackFontResolver = new FontFiles();
        }

        public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic) =>
            bold && Bold.Any(File.Exists) ? new FontResolverInfo("qrbill-bold") : new FontResolverInfo("qrbill-regular", bold, italic);

        public byte[] GetFont(string faceName) =>
            File.ReadAllBytes((faceName == "qrbill-bold" ? Bold : Regular).First(File.Exists));
    }
}
