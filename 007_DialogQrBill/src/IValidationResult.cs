/*
 * The dual COM interface for a validation outcome. Unlike the other interfaces, it returns the
 * concrete ValidationMessage and Bill classes rather than their interfaces.
 */
using System;
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("E227598F-A4F9-4D11-B231-DA2CAB9BAB81")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IValidationResult {
        ValidationMessage[] ValidationMessages { get; }
        bool HasMessages { get; }
        bool HasWarnings { get; }
        bool HasErrors { get; }
        bool IsValid { get; }
        Bill CleanedBill { get; set; }
    }
}
