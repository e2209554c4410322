using System.Runtime.InteropServices;

namespace ObriTra.Interop
{
    /// <summary>
    /// The events of ObriTra.Programm as the ERP's COM sinks receive them.
    /// </summary>
    [ComVisible(true)]
    [Guid("DFF824AF-6EC7-4325-B771-3D7BBB449367")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IComInteropEvents
    {
        [DispId(1)]
        void OnError(ErrorMessageArgs eargs);

        [DispId(2)]
        void OnRechnungenListChanged(RechnungenListEventArgs eargs);
    }
}
