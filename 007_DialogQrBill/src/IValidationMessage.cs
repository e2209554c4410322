/*
 * The dual COM interface for one validation finding: its severity, the field concerned, a message
 * key and that message's parameters.
 */
using System;
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [Guid("8E03AF41-6D68-449A-A51C-48F476C0ACE9")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [ComVisible(true)]
    public interface IValidationMessage {
        MessageType Type { get; set; }
        string Field { get; set; }
        string MessageKey { get; set; }
        string[] MessageParameters { get; set; }
    }
}
