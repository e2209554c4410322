/*
 * Wraps the library's validation result for COM. The status flags are forwarded as they are, while
 * the messages and the cleaned bill are re-wrapped each time they are read.
 */
using Codecrete.SwissQRBill.Generator;
using System;
using System.Runtime.InteropServices;

namespace Dialog.QrBill {
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("D81171BF-A8AB-417B-B930-39078EB4A93A")]
    [ComVisible(true)]
    public class ValidationResult : IValidationResult {
        private readonly Codecrete.SwissQRBill.Generator.ValidationResult _validationResult;

        public ValidationResult()
        {
            // The public constructor gives an empty result for COM clients.
            _validationResult = new Codecrete.SwissQRBill.Generator.ValidationResult();
        }

        internal ValidationResult(Codecrete.SwissQRBill.Generator.ValidationResult validationResult) {
            _validationResult = validationResult;
        }

        public ValidationMessage[] ValidationMessages {
            get {
                // Each read builds a new array of fresh wrappers, and each element wraps the
                // library message at the same position.
                return Array.ConvertAll(_validationResult.ValidationMessages.ToArray(),
                                        item => new ValidationMessage(item));
            }
        }

        public bool HasMessages {
            get { return _validationResult.HasMessages; }
        }

        public bool HasWarnings {
            get { return _validationResult.HasWarnings; }
        }

        public bool HasErrors {
            get { return _validationResult.HasErrors; }
        }

        public bool IsValid {
            get { return _validationResult.IsValid; }
        }

        public Bill CleanedBill {
            // The wrapper is built through Bill's internal constructor, so the date-based default
            // character set is not applied and the cleaned bill keeps the library's own setting.
            get { return new Bill(_validationResult.CleanedBill); }
            // Assigning null throws, because the setter reads InternalBill from the value.
            set { _validationResult.CleanedBill = value.InternalBill; }
        }
    }
}
