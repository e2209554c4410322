/*
 * Wraps the generator library's address object so COM clients can read and write a bill
 * participant's name, street, house number, postal code, town and country code. Every property
 * reads from or writes straight into the one wrapped object, so a change made here shows up in any
 * bill holding that object. The address can also be flattened into one line of text, and that text
 * is checked for characters that code page 1252 cannot hold.
 */
using System;
using Codecrete.SwissQRBill.Generator;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace Dialog.QrBill {

    /// <summary>
    /// Address of a bill participant
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("CCEBC9D3-1556-462E-9F67-1792630D7994")]
    [ComVisible(true)]
    public class Address : IAddress {

        /// <summary>
        /// The wrapped library object. The internal constructor stores whatever reference it is
        /// given, which can be null when a bill has no debtor; ToString and HasExtendedCharacters
        /// handle that case.
        /// </summary>
        private readonly Codecrete.SwissQRBill.Generator.Address _address;

        public Address() {
            _address = new Codecrete.SwissQRBill.Generator.Address();
        }

        internal Address(Codecrete.SwissQRBill.Generator.Address address) {
            _address = address;
        }


        [ComVisible(false)]
        public Codecrete.SwissQRBill.Generator.Address InternalAddress {
            get {
                return _address;
            }
        }

        /// <summary>
        /// Read-only. The library's value is cast by number, so the member order in AddressType
        /// decides the result.
        /// </summary>
        public AddressType Type {
            get { return (AddressType)_address.Type; }
        }


        public string Name {
            get { return _address.Name; }
            set { _address.Name = value; }
        }


        public string Street {
            get { return _address.Street; }
            set { _address.Street = value; }
        }


        public string HouseNo {
            get { return _address.HouseNo; }
            set { _address.HouseNo = value; }
        }


        public string PostalCode {
            get { return _address.PostalCode; }
            set { _address.PostalCode = value; }
        }


        public string Town {
            get { return _address.Town; }
            set { _address.Town = value; }
        }


        public string CountryCode {
            get { return _address.CountryCode; }
            set { _address.CountryCode = value; }
        }

        public override string ToString() {
            // A null wrapped address gives an empty string rather than an exception.
            if (_address == null)
                return string.Empty;

            // Example: Name "Shop", Street "Main", HouseNo "5", PostalCode "8000", Town "Zurich",
            // CountryCode "CH" gives "Shop, Main 5, 8000 Zurich, CH".
            return $"{_address.Name}, {_address.Street} {_address.HouseNo}, {_address.PostalCode} {_address.Town}, {_address.CountryCode}";
        }


        /// <summary>
        /// This is an explicit interface implementation, so it is reachable only through IAddress.
        /// It returns true when any character of the ToString text changes after a round trip
        /// through code page 1252.
        /// </summary>
        bool IAddress.HasExtendedCharacters() {

            if (_address == null) {
                return false;
            }

            var addressText = this.ToString();
            var latin1Encoding = System.Text.Encoding.GetEncoding(1252);

            string[] extendedCharacters =
                 addressText
                .Where(c => {
                    string character = c.ToString();
                    byte[] encodedChar = latin1Encoding.GetBytes(character);
                    // A character such as 'ä' survives the round trip. A character that code page
                    // 1252 lacks, such as 'ő', comes back as a different character and is flagged.
                    return latin1Encoding.GetString(encodedChar) != character;
                })
                .Distinct()
                .ToList()
                .ConvertAll<string>(c => c.ToString())
                .ToArray();

            // The list of distinct offending characters is built above, but only whether it is
            // empty decides the result.
            if (extendedCharacters.Any()) {
                return true;
            }

            return false;
        }

    }
}
