/*
 * IDispatch interface that takes a .cer file path and returns the certificate's details as a
 * CertificateInformationResponse.
 */
using System.Runtime.InteropServices;
using WELROFEN.XEngineNETWrapper.DataContracts;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISecurityTools
    {
        [DispId(1)]
        CertificateInformationResponse CertificateInformation(string pathCerFile);
    }
}
