/*
 * Wraps the generator library's bill for COM, passing each property straight through to the
 * wrapped object. Nested format and address objects are handed out as fresh wrappers over the
 * bill's own objects. A bill created from COM gets a default character set chosen by comparing
 * today's date with a fixed cutoff.
 */
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;
using System;

namespace Dialog.QrBill {
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("F92775A2-5BC0-46A3-8167-DA113097C043")]
    [ComVisible(true)]
    public class Bill : IBill {
        private readonly Codecrete.SwissQRBill.Generator.Bill _bill;

        public Bill() {
            _bill = new Codecrete.SwissQRBill.Generator.Bill();

            // Only the public constructor applies the default. The internal constructor keeps the
            // character set the wrapped bill already has.
            SetDefaultCharacterSet();
        }


        private void SetDefaultCharacterSet() {
            var default2025CharacterSetChange = new DateTime(2025, 11, 21);
            // The result depends on the machine's local date at construction. On or after the
            // cutoff a new bill uses ExtendedLatin; before it, Latin1Subset.
            var isAfter2025CharacterSetChange = DateTime.Today >= default2025CharacterSetChange;

            if (isAfter2025CharacterSetChange) {
                _bill.CharacterSet = Codecrete.SwissQRBill.Generator.SpsCharacterSet.ExtendedLatin;
            } else {
                _bill.CharacterSet = Codecrete.SwissQRBill.Generator.SpsCharacterSet.Latin1Subset;
            }
        }


        /// <summary>
        /// Used for bills that come back from the library, such as a cleaned bill after validation.
        /// </summary>
        internal Bill(Codecrete.SwissQRBill.Generator.Bill bill) {
            _bill = bill;
        }


        [ComVisible(false)]
        public Codecrete.SwissQRBill.Generator.Bill InternalBill {
            get {
                return _bill;
            }
        }


        public string Account {
            get { return _bill.Account; }
            set { _bill.Account = value; }
        }


        public string BillInformation {
            get { return _bill.BillInformation; }
            set { _bill.BillInformation = value; }
        }


        public string UnstructuredMessage {
            get { return _bill.UnstructuredMessage; }
            set { _bill.UnstructuredMessage = value; }
        }

        public QrBillStandardVersion Version {
            // Cast by number between this enum and the library's version enum.
            get { return (QrBillStandardVersion)_bill.Version; }
            set { _bill.Version = (Codecrete.SwissQRBill.Generator.Bill.QrBillStandardVersion)value; }
        }

        public double Amount {
            // Marshalled as the COM currency type in both directions.
            [return: MarshalAs(UnmanagedType.Currency)]
            get {
                // An unset amount reads as 0, so callers must check IsAmountSpecified to tell "no
                // amount" from zero.
                return Convert.ToDouble(_bill.Amount ?? 0);
            }
            [param: MarshalAs(UnmanagedType.Currency)]
            set {
                // Setting any value, including 0, makes the amount specified.
                _bill.Amount = Convert.ToDecimal(value);
            }
        }

        public bool IsAmountSpecified {
            get { return _bill.Amount != null; }
            // Setting true leaves the current amount as it is, which stays null if none was set.
            // Setting false clears the amount to null.
            set { _bill.Amount = value ? _bill.Amount : null; }
        }


        public string Currency {
            get { return _bill.Currency; }
            set { _bill.Currency = value; }
        }


        public IBillFormat Format {
            // Each read builds a new wrapper around the bill's own format object, so property
            // changes on the returned wrapper change this bill.
            get { return new BillFormat(_bill.Format); }
            set { _bill.Format = value.InternalBillFormat; }
        }


        public IAddress Creditor {
            get { return new Address(_bill.Creditor); }
            // The setter dereferences value.InternalAddress, so assigning null throws a
            // NullReferenceException.
            set { _bill.Creditor = value.InternalAddress; }
        }


        public string Reference {
            get { return _bill.Reference; }
            set { _bill.Reference = value; }
        }


        public IAddress Debtor {
            get {
                // This never returns null: a missing debtor comes back as an Address whose wrapped
                // object is null.
                return new Address(_bill.Debtor);
            }
            set {
                _bill.Debtor = value.InternalAddress;
            }
        }


        public CharacterSet CharacterSet {
            get { return (CharacterSet)_bill.CharacterSet; }
            // Cast by number, so the member order in CharacterSet must line up with the library's
            // character sets.
            set { _bill.CharacterSet = (Codecrete.SwissQRBill.Generator.SpsCharacterSet)value; }
        }
    }
}
