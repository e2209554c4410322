/*
 * A read-only COM view of error event data, holding one error text.
 */
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("FBDD8C9C-5B1B-4678-9027-A442C62FAE25")]
    public interface iErrorMessageArgs
    {
        string Error { get; }
    }
}
