/*
 * Declares an IDispatch-only COM interface carrying the results of sealing a document (the seal,
 * certificate data and original string) plus an error message.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper.DataContracts
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISealDocumentResponse
    {
        #region Properties
        [DispId(1)]
        string DigitalSeal { get; set; }
        [DispId(2)]
        string Certify { get; set; }
        [DispId(3)]
        string CertifyNumber { get; set; }
        [DispId(4)]
        string OriginalString { get; set; }
        [DispId(5)]
        string ErrorMessage { get; set; }
        [DispId(6)]
        string Issuer { get; set; }
        [DispId(7)]
        string Subject { get; set; }
        #endregion
    }
}
