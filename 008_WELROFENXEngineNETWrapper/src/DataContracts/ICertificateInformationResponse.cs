/*
 * Declares an IDispatch-only COM interface through which late-bound clients read and write
 * certificate details, the certificate's validity dates and an error message.
 */
using System;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper.DataContracts
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ICertificateInformationResponse
    {
        #region Properties
        /// <summary>
        /// Late-bound callers bind by these dispatch numbers, so renumbering them breaks existing
        /// clients.
        /// </summary>
        [DispId(1)]
        string Rfc { get; set; }
        [DispId(2)]
        string Organization { get; set; }
        [DispId(3)]
        string SerialNumber { get; set; }
        [DispId(4)]
        DateTime NotBefore { get; set; }
        [DispId(5)]
        DateTime NotAfter { get; set; }
        [DispId(6)]
        string ErrorMessage { get; set; }
        [DispId(7)]
        string IssuerCN { get; set; }
        [DispId(8)]
        bool IsCSD { get; set; }
        #endregion
    }
}
