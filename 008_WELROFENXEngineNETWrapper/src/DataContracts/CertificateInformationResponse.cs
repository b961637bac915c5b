/*
 * COM-visible result of reading a certificate. It holds subject and issuer details, validity
 * dates, a CSD flag, and an error message that stands in for an exception.
 */
using System;
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper.DataContracts
{
    /// <summary>
    /// ClassInterfaceType.None exposes the object to COM only through
    /// ICertificateInformationResponse, so that interface defines what callers see.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class CertificateInformationResponse : ICertificateInformationResponse
    {
        public string Rfc { get; set; }
        public string Organization { get; set; }
        public string SerialNumber { get; set; }
        public DateTime NotBefore { get; set; }
        public DateTime NotAfter { get; set; }
        public string ErrorMessage { get; set; }
        public string IssuerCN { get; set; }
        public bool IsCSD { get; set; }
    }
}
