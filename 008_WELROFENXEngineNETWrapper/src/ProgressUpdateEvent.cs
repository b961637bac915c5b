/*
 * Callback reporting two named progress values, primary and secondary; hidden from COM.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(false)]
    public delegate void ProgressUpdateEventHandler(
        string primaryProcess,
        int primaryValue,
        string secondaryProcess,
        int secondaryValue);
}
