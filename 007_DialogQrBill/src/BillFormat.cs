/*
 * Wraps the library's bill format, which controls layout, language, separator, font, resolution
 * and graphics format. Instances are created only through Bill.Format over a bill's existing
 * format object, so every setter changes that bill's output directly.
 */
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("188A5F8C-16E9-4D05-B085-D21189343F2F")]
    [ComVisible(true)]
    public class BillFormat : IBillFormat {
        private readonly Codecrete.SwissQRBill.Generator.BillFormat _billFormat;

        /// <summary>
        /// There is no public parameterless constructor, so instances come from Bill.Format rather
        /// than being created on their own.
        /// </summary>
        internal BillFormat(Codecrete.SwissQRBill.Generator.BillFormat billFormat) {
            _billFormat = billFormat;
        }

        [ComVisible(false)]
        public Codecrete.SwissQRBill.Generator.BillFormat InternalBillFormat {
            get {
                return _billFormat;
            }
        }


        public OutputSize OutputSize {
            // The enum properties here convert by numeric cast, so each enum's member order
            // decides which library value is meant.
            get { return (OutputSize)_billFormat.OutputSize; }
            set { _billFormat.OutputSize = (Codecrete.SwissQRBill.Generator.OutputSize)value; }
        }


        public Language Language {
            get { return (Language)_billFormat.Language; }
            set { _billFormat.Language = (Codecrete.SwissQRBill.Generator.Language)value; }
        }


        public SeparatorType SeparatorType {
            get { return (SeparatorType)_billFormat.SeparatorType; }
            set { _billFormat.SeparatorType = (Codecrete.SwissQRBill.Generator.SeparatorType)value; }
        }


        public string FontFamily {
            get { return _billFormat.FontFamily; }
            set { _billFormat.FontFamily = value; }
        }


        public int Resolution {
            get { return _billFormat.Resolution; }
            // Passed through unchanged; QrBill.Draw overwrites it with its own resolution
            // argument.
            set { _billFormat.Resolution = value; }
        }


        public GraphicsFormat GraphicsFormat {
            get { return (GraphicsFormat)_billFormat.GraphicsFormat; }
            set { _billFormat.GraphicsFormat = (Codecrete.SwissQRBill.Generator.GraphicsFormat)value; }
        }
    }
}
