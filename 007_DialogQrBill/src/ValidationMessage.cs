/*
 * Wraps one of the library's validation messages, passing each property straight through. The
 * public constructor creates an empty message for COM clients. The internal constructor is what
 * ValidationResult uses to wrap the library's messages.
 */
using Codecrete.SwissQRBill.Generator;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("C2D694EF-3F43-48B5-BE33-1A30D75C55F8")]
    [ComVisible(true)]
    public class ValidationMessage : IValidationMessage {
        private readonly Codecrete.SwissQRBill.Generator.ValidationMessage _validationMessage;

        public ValidationMessage() {
            _validationMessage = new Codecrete.SwissQRBill.Generator.ValidationMessage();
        }

        internal ValidationMessage(Codecrete.SwissQRBill.Generator.ValidationMessage validationMessage) {
            _validationMessage = validationMessage;
        }

        /// <summary>
        /// Cast by number, so the order of Warning and Error must line up with the library's
        /// message types.
        /// </summary>
        public MessageType Type {
            get { return (MessageType)_validationMessage.Type; }
            set { _validationMessage.Type = (Codecrete.SwissQRBill.Generator.ValidationMessage.MessageType)value; }
        }

        public string Field {
            get { return _validationMessage.Field; }
            set { _validationMessage.Field = value; }
        }

        public string MessageKey {
            get { return _validationMessage.MessageKey; }
            set { _validationMessage.MessageKey = value; }
        }

        public string[] MessageParameters {
            get { return _validationMessage.MessageParameters; }
            set { _validationMessage.MessageParameters = value; }
        }
    }
}
