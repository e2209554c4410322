/*
 * The dual COM interface through which an Address is used. InternalAddress is hidden from COM;
 * Bill uses it to extract the library object when an address is assigned.
 */
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("8B7D7C88-2A3F-4C3C-B5A1-8BD5AB028267")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IAddress {
        [ComVisible(false)]
        Codecrete.SwissQRBill.Generator.Address InternalAddress { get; }
        AddressType Type { get; }
        string Name { get; set; }
        string Street { get; set; }
        string HouseNo { get; set; }
        string PostalCode { get; set; }
        string Town { get; set; }
        string CountryCode { get; set; }
        bool HasExtendedCharacters();
    }
}
