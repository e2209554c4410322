// Replacement for the unserved Codecrete.SwissQRBill.Generator library: the layout of the payment part and
// receipt (dimensions, text blocks and their titles per language as given by the Swiss Implementation
// Guidelines for the QR-bill) for each OutputSize, and the Swiss QR code (Net.Codecrete.QrCodeGenerator).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Net.Codecrete.QrCodeGenerator;

namespace Codecrete.SwissQRBill.Generator
{
    internal static class Layout
    {
        internal const double PtMm = 25.4 / 72;

        // Receipt, Payment part, Account / Payable to, Reference, Additional information, Currency, Amount,
        // Acceptance point, Payable by, Payable by (name/address), Separate before paying in
        private static readonly Dictionary<Language, string[]> Texts = new Dictionary<Language, string[]>
        {
            [Language.EN] = new[] { "Receipt", "Payment part", "Account / Payable to", "Reference", "Additional information", "Currency", "Amount", "Acceptance point", "Payable by", "Payable by (name/address)", "Separate before paying in" },
            [Language.DE] = new[] { "Empfangsschein", "Zahlteil", "Konto / Zahlbar an", "Referenz", "Zusätzliche Informationen", "Währung", "Betrag", "Annahmestelle", "Zahlbar durch", "Zahlbar durch (Name/Adresse)", "Vor der Einzahlung abzutrennen" },
            [Language.FR] = new[] { "Récépissé", "Section paiement", "Compte / Payable à", "Référence", "Informations supplémentaires", "Monnaie", "Montant", "Point de dépôt", "Payable par", "Payable par (nom/adresse)", "A détacher avant le versement" },
            [Language.IT] = new[] { "Ricevuta", "Sezione pagamento", "Conto / Pagabile a", "Riferimento", "Informazioni supplementari", "Valuta", "Importo", "Punto di accettazione", "Pagabile da", "Pagabile da (nome/indirizzo)", "Da staccare prima del versamento" },
            [Language.RM] = new[] { "Quittanza", "Part da pajament", "Conto / Da pajar a", "Referenza", "Infurmaziuns supplementaras", "Valuta", "Import", "Post da consegna", "Da pajar da", "Da pajar da (num/adressa)", "Da separar avant il pajament" },
        };

        internal static byte[] Draw(Bill bill, string payload)
        {
            var f = bill.Format;
            var data = Encoding.UTF8.GetBytes(payload);
            var qr = QrCode.EncodeSegments(new List<DataSegment> { DataSegment.MakeSegment(DataSegmentMode.Binary, new ArraySegment<byte>(data)) },
                QrCode.Ecc.Medium, 1, 40, false);
            double w = 210, h = 105, top = 0;
            switch (f.OutputSize)
            {
                case OutputSize.A4PortraitSheet: h = 297; top = 192; break;
                case OutputSize.QrBillExtraSpace: h = 110; top = 5; break;
                case OutputSize.PaymentPartOnly: w = 148; break;
                case OutputSize.QrCodeOnly: w = h = 46; break;
                case OutputSize.QrCodeWithQuietZone: w = h = 56; break;
            }
            ICanvas c = f.GraphicsFormat == GraphicsFormat.PDF ? new PdfCanvas(w, h, f.FontFamily)
                : f.GraphicsFormat == GraphicsFormat.PNG ? new PngCanvas(w, h, f.Resolution, f.FontFamily)
                : (ICanvas)new SvgCanvas(w, h, f.FontFamily);
            if (f.OutputSize == OutputSize.QrCodeOnly || f.OutputSize == OutputSize.QrCodeWithQuietZone)
                DrawQrCode(c, qr, f.OutputSize == OutputSize.QrCodeOnly ? 0 : 5, f.OutputSize == OutputSize.QrCodeOnly ? 0 : 5);
            else
                new Painter(c, bill, Texts[f.Language], f.OutputSize == OutputSize.PaymentPartOnly ? -62 : 0, top).Paint(qr);
            return c.Finish();
        }

        /// <summary>The QR code, 46 x 46 mm, with the Swiss cross (7 x 7 mm) in its centre.</summary>
        internal static void DrawQrCode(ICanvas c, QrCode qr, double x, double y)
        {
            double m = 46.0 / qr.Size;
            for (int row = 0; row < qr.Size; row++)
                for (int col = 0; col < qr.Size; col++)
                {
                    if (!qr.GetModule(col, row)) continue;
                    int run = col;
                    while (run + 1 < qr.Size && qr.GetModule(run + 1, row)) run++;
                    c.Rect(x + col * m, y + row * m, (run - col + 1) * m, m, true);
                    col = run;
                }
            double cx = x + 23, cy = y + 23;
            c.Rect(cx - 3.5, cy - 3.5, 7, 7, false);
            c.Rect(cx - 3, cy - 3, 6, 6, true);
            c.Rect(cx - 0.5625, cy - 1.875, 1.125, 3.75, false);
            c.Rect(cx - 1.875, cy - 0.5625, 3.75, 1.125, false);
        }

        /// <summary>Estimated text width in mm (Helvetica-like proportions), for wrapping and right alignment.</summary>
        internal static double Width(string text, double sizePt, bool bold)
        {
            // This stub estimates widths from a few fixed character classes, while the library
            // measures text with Helvetica font metrics, so wrapped lines and right-aligned
            // positions can come out different.
            double em = 0;
            foreach (var ch in text)
                em += " .,:;'!|iljfrt()[]/-".IndexOf(ch) >= 0 ? 0.3 : char.IsUpper(ch) ? 0.68 : char.IsDigit(ch) ? 0.56 : ch == 'm' || ch == 'w' ? 0.8 : 0.53;
            return em * sizePt * PtMm * (bold ? 1.08 : 1.0);
        }
    }

    /// <summary>Receipt (62 mm) and payment part (148 mm) of the 210 x 105 mm QR bill, placed at (dx, dy).</summary>
    internal class Painter
    {
        private readonly ICanvas _c;
        private readonly Bill _b;
        private readonly string[] _t;
        private readonly double _dx, _dy;
        private double _y;

        internal Painter(ICanvas c, Bill b, string[] texts, double dx, double dy) { _c = c; _b = b; _t = texts; _dx = dx; _dy = dy; }

        internal void Paint(QrCode qr)
        {
            if (_dx < 0) { PaymentPart(qr); return; } // payment part only: no receipt, no separators
            Receipt();
            PaymentPart(qr);
            Separators();
        }

        private void Receipt()
        {
            Text(5, 5 + 11 * 0.8 * Layout.PtMm, _t[0], 11, true);
            _y = 12;
            Block(5, 52, 6, 8, _t[2], Account().Concat(AddressLines(_b.Creditor)));
            if (_b.Reference != null) Block(5, 52, 6, 8, _t[3], new[] { Reference() });
            if (_b.Debtor != null) Block(5, 52, 6, 8, _t[8], AddressLines(_b.Debtor));
            else { Block(5, 52, 6, 8, _t[9], new string[0]); Corners(5, _y, 52, 20); }
            AmountSection(5, 17, 6, 8, 27, 30, 10);
            Text(57 - Layout.Width(_t[7], 6, true), 82 + 6 * Layout.PtMm, _t[7], 6, true);
        }

        private void PaymentPart(QrCode qr)
        {
            Text(67, 5 + 11 * 0.8 * Layout.PtMm, _t[1], 11, true);
            Layout.DrawQrCode(_c, qr, 67 + _dx, 17 + _dy);
            AmountSection(67, 18, 8, 10, 78, 40, 15);
            _y = 5;
            Block(118, 87, 8, 10, _t[2], Account().Concat(AddressLines(_b.Creditor)));
            if (_b.Reference != null) Block(118, 87, 8, 10, _t[3], new[] { Reference() });
            var info = new[] { _b.UnstructuredMessage, _b.BillInformation }.Where(s => s != null).ToArray();
            if (info.Length > 0) Block(118, 87, 8, 10, _t[4], info);
            if (_b.Debtor != null) Block(118, 87, 8, 10, _t[8], AddressLines(_b.Debtor));
            else { Block(118, 87, 8, 10, _t[9], new string[0]); Corners(118, _y, 65, 25); }
        }

        private void AmountSection(double x, double amountX, double head, double size, double boxX, double boxW, double boxH)
        {
            double y = 68 + head * Layout.PtMm;
            Text(x, y, _t[5], head, true);
            Text(x + amountX, y, _t[6], head, true);
            y += size * 1.1 * Layout.PtMm + 0.5;
            Text(x, y, _b.Currency, size, false);
            if (_b.Amount != null)
                Text(x + amountX, y, _b.Amount.Value.ToString("#,##0.00", new NumberFormatInfo { NumberGroupSeparator = " ", NumberDecimalSeparator = "." }), size, false);
            else
                Corners(boxX, 71.5, boxW, boxH);
        }

        /// <summary>A heading and its values (wrapped to width), then a blank line.</summary>
        private void Block(double x, double width, double head, double size, string heading, IEnumerable<string> values)
        {
            double line = (size + 1) * Layout.PtMm;
            _y += head * Layout.PtMm;
            Text(x, _y, heading, head, true);
            _y += line - head * Layout.PtMm + 0.3;
            foreach (var value in values)
                foreach (var part in Wrap(value, width, size))
                {
                    _y += size * Layout.PtMm;
                    Text(x, _y, part, size, false);
                    _y += line - size * Layout.PtMm;
                }
            _y += line * 0.8;
        }

        private static IEnumerable<string> Wrap(string text, double width, double size)
        {
            var current = "";
            foreach (var word in text.Split(' '))
            {
                var next = current.Length == 0 ? word : current + " " + word;
                if (current.Length > 0 && Layout.Width(next, size, false) > width) { yield return current; current = word; }
                else current = next;
            }
            if (current.Length > 0) yield return current;
        }

        private IEnumerable<string> Account() => new[] { Group(_b.Account, 0, 4) };

        private string Reference() => QRBill.ReferenceType(_b.Reference) == "QRR" ? Group(_b.Reference, 2, 5) : Group(_b.Reference, 0, 4);

        /// <summary>Groups of n characters separated by spaces, after a first group of the given length.</summary>
        private static string Group(string s, int first, int n)
        {
            var sb = new StringBuilder(s.Substring(0, first));
            for (int i = first; i < s.Length; i += n) sb.Append(sb.Length > 0 ? " " : "").Append(s.Substring(i, Math.Min(n, s.Length - i)));
            return sb.ToString();
        }

        private static IEnumerable<string> AddressLines(Address a)
        {
            var street = string.Join(" ", new[] { a.Street, a.HouseNo }.Where(s => s != null));
            var town = string.Join(" ", new[] { a.PostalCode, a.Town }.Where(s => s != null));
            if (a.CountryCode != "CH" && a.CountryCode != "LI") town = a.CountryCode + " - " + town;
            return new[] { a.Name, street, town }.Where(s => !string.IsNullOrEmpty(s));
        }

        /// <summary>Corner marks of a field to be filled in by hand.</summary>
        private void Corners(double x, double y, double w, double h)
        {
            const double l = 3, pen = 0.75;
            foreach (var (cx, cy, sx, sy) in new[] { (x, y, 1, 1), (x + w, y, -1, 1), (x, y + h, 1, -1), (x + w, y + h, -1, -1) })
            {
                Line(cx, cy, cx + sx * l, cy, pen, SeparatorType.SolidLine);
                Line(cx, cy, cx, cy + sy * l, pen, SeparatorType.SolidLine);
            }
        }

        private void Separators()
        {
            var type = _b.Format.SeparatorType;
            if (type == SeparatorType.None) return;
            if (_b.Format.OutputSize == OutputSize.A4PortraitSheet)
                Text(105 - Layout.Width(_t[10], 7, false) / 2, -2, _t[10], 7, false);
            Line(0, 0, 210, 0, 0.5, type);
            Line(62, 0, 62, 105, 0.5, type);
            if (type == SeparatorType.SolidLineWithScissors || type == SeparatorType.DashedLineWithScissors || type == SeparatorType.DottedLineWithScissors)
            {
                Scissors(5, 0, false);
                Scissors(62, 5, true);
            }
        }

        /// <summary>Scissors symbol: two finger rings and two crossing blades, along the line through (x, y).</summary>
        private void Scissors(double x, double y, bool vertical)
        {
            (double, double) P(double a, double b) => vertical ? (x + b, y + a) : (x + a, y + b);
            var r1 = P(-1.6, -1); var r2 = P(-1.6, 1); var b1 = P(2.2, -0.9); var b2 = P(2.2, 0.9);
            _c.Rect(Math.Min(r1.Item1, b2.Item1) - 0.8 + _dx, Math.Min(r1.Item2, b2.Item2) - 0.8 + _dy,
                Math.Abs(b2.Item1 - r1.Item1) + 1.6, Math.Abs(b2.Item2 - r1.Item2) + 1.6, false);
            _c.Circle(r1.Item1 + _dx, r1.Item2 + _dy, 0.6, 0.6);
            _c.Circle(r2.Item1 + _dx, r2.Item2 + _dy, 0.6, 0.6);
            Line(r1.Item1, r1.Item2, b2.Item1, b2.Item2, 0.6, SeparatorType.SolidLine);
            Line(r2.Item1, r2.Item2, b1.Item1, b1.Item2, 0.6, SeparatorType.SolidLine);
        }

        private void Text(double x, double y, string s, double size, bool bold)
        {
            if (!string.IsNullOrEmpty(s)) _c.Text(x + _dx, y + _dy, s, size, bold);
        }

        private void Line(double x1, double y1, double x2, double y2, double widthPt, SeparatorType type) =>
            _c.Line(x1 + _dx, y1 + _dy, x2 + _dx, y2 + _dy, widthPt, type);
    }
}
