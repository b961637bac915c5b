/*
 * Late-bound COM interface for connectivity. Two flags report internet availability and whether a
 * check has completed, CheckInternet runs that check, and CallWebService returns a string with
 * errors given through an out parameter.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ICommunicationTools
    {
        [DispId(1)]
        bool InternetIsAvailable { get; set; }
        [DispId(2)]
        bool CheckInternetProcessCompleted { get; set; }
        [DispId(3)]
        string CallWebService(string url, string body, string contentType, string soapAction, string method, out string errorMessage);
        [DispId(4)]
        void CheckInternet();
    }
}
