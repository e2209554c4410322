/*
 * Carries one error text through a COM-visible argument object; the text is set only by the
 * constructor and is read-only to callers.
 */
using System;
using System.Runtime.InteropServices;

namespace ObriTra
{
    [ComVisible(true)]
    [Guid("87C73E5A-5056-4C89-826F-74D060D9FBC4")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ErrorMessageArgs : iErrorMessageArgs
    {
        public ErrorMessageArgs()
        {
        }

        public ErrorMessageArgs(string error)
        {
            this.Error = error;
        }

        public string Error { get; private set; }
    }
}
