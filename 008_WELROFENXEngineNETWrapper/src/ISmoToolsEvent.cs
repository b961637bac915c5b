using System.ComponentModel;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    /// <summary>
    /// Source interface of SmoTools' events: each method is named after the event it raises.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISmoToolsEvent
    {
        [DispId(1)]
        void OnProgressUpdateEvent(string primaryProcess, int primaryValue, string secondaryProcess, int secondaryValue);
        [DispId(2)]
        void CheckCancel(object sender, CancelEventArgs e);
    }
}
