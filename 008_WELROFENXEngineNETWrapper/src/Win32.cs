using System.Runtime.InteropServices;

namespace WELROFEN.XEngineNETWrapper
{
    /// <summary>
    /// Represents the Win32.
    /// </summary>
    public class Win32
    {
        /// <summary>
        /// Creates a self-signed certificate.
        /// </summary>
        /// <param name="hProv">Crypto Service Provider (CSP).</param>
        /// <param name="pSubjectIssuerBlob">Data (BLOB) that is signed. This BLOB contains a list of property identifiers (IDs) and their values. Both value IDs and values can either be stored with each certificate or be provided by the CSP when it is needed.</param>
        /// <param name="dwFlagsm">We can set no flags.</param>
        /// <param name="pKeyProvInfo">Contains the data used to acquire the signing key by using CryptAcquireContext and CryptGetUserKey. This data can also be shared with the CSP when it is needed.</param>
        /// <param name="pSignatureAlgorithm">optional the algorithm used for signing.</param>
        /// <param name="pStartTime">Start validity date. This member is ignored (that is, as if it is NULL) if StartTime.wYear is set to zero.</param>
        /// <param name="pEndTime">Stop validity date. This member is ignored (that is, as if it is NULL) if StopTime.wYear is set to zero.</param>
        /// <param name="other">An array of extensions to add to the certificate.</param>
        /// <returns>A pointer to a CERT_CONTEXT structure. The returned context is a duplicate of the signing certificate context. It must be freed by passing it to the CertFreeCertificateContext function when it is no longer needed.</returns>
        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern System.IntPtr CertCreateSelfSignCertificate(
            System.IntPtr hProv,
            ref WELROFEN.XEngineNETWrapper.CERT_NAME_BLOB pSubjectIssuerBlob,
            uint dwFlagsm,
            ref WELROFEN.XEngineNETWrapper.CRYPT_KEY_PROV_INFO pKeyProvInfo,
            System.IntPtr pSignatureAlgorithm,
            System.IntPtr pStartTime,
            System.IntPtr pEndTime,
            System.IntPtr other);

        /// <summary>
        /// Converts a certificate name string that is in X.500 or RFC 1779 format into an encoded certificate name.
        /// </summary>
        /// <param name="dwCertEncodingType">The encoding type.</param>
        /// <param name="pszX500">A NULL-terminated Unicode string that contains the certificate name to convert.</param>
        /// <param name="dwStrType">Specifies the format of the input string.</param>
        /// <param name="pvReserved">Reserved for future use.</param>
        /// <param name="pbEncoded">A pointer to the array that receives the encoded name.</param>
        /// <param name="pcbEncoded">A pointer to a DWORD that contains the number of bytes in the pwszCertEncoded buffer.</param>
        /// <param name="other">Reserved for future use.</param>
        /// <returns>If the function succeeds, the return value is true.</returns>
        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CertStrToName(
            uint dwCertEncodingType,
            string pszX500,
            uint dwStrType,
            System.IntPtr pvReserved,
            [In, Out]byte[] pbEncoded,
            ref uint pcbEncoded,
            System.IntPtr other);

        /// <summary>
        /// Frees the certificate context that is passed in the hCertStore parameter.
        /// </summary>
        /// <param name="hCertStore">Pointer to the certificate context to be freed.</param>
        /// <returns>The function always succeeds. </returns>
        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CertFreeCertificateContext(System.IntPtr hCertStore);
    }
}
