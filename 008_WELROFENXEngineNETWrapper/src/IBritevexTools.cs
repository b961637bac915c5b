/*
 * IDispatch interface with a single call that takes a requested resource as a string and returns a
 * string.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IBritevexTools
    {
        [DispId(1)]
        string GetAdditionalResource(string requestResource);
    }
}
