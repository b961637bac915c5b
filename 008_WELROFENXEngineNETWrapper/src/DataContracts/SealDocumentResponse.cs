/*
 * COM-visible result of sealing a document: the Base64 seal, the Base64 certificate and its
 * number, the original string that was signed, and an error message when sealing fails.
 */
using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper.DataContracts
{
    /// <summary>
    /// COM clients reach these properties only through ISealDocumentResponse.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class SealDocumentResponse : ISealDocumentResponse
    {
        public string DigitalSeal { get; set; }
        public string Certify { get; set; }
        public string CertifyNumber { get; set; }
        public string OriginalString { get; set; }
        public string ErrorMessage { get; set; }
        public string Issuer { get; set; }
        public string Subject { get; set; }
    }
}
