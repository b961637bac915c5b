/*
 * Reads a certificate file and copies its serial number, selected subject and issuer fields, and
 * validity dates into a response object exposed to COM. Any exception from loading or parsing is
 * caught and its message is put in ErrorMessage, so callers check that field instead of handling
 * exceptions.
 */
using System;
using System.Xml.XPath;
using System.Text.RegularExpressions;
using WELROFEN.XEngineNETWrapper.DataContracts;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Globalization;

namespace WELROFEN.XEngineNETWrapper
{
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class SecurityTools : ISecurityTools
    {
        public CertificateInformationResponse CertificateInformation(string pathCerFile)
        {
            CertificateInformationResponse response = new CertificateInformationResponse();

            try
            {
                X509Certificate2 cerCertificate = new X509Certificate2(pathCerFile);
                // The serial number arrives as a hex string, and each byte pair is decoded as
                // UTF-8 text, so "3330" becomes "30".
                response.SerialNumber = HexToString(cerCertificate.SerialNumber);
                response.Rfc = GetCertificateInformation(cerCertificate.Subject, @"OID.2.5.4.45=([^,]+)");
                response.Organization = GetCertificateInformation(cerCertificate.Subject, @"O=([^,]+)");
                response.NotBefore = cerCertificate.NotBefore;
                response.NotAfter = cerCertificate.NotAfter;
                response.IssuerCN = GetCertificateInformation(cerCertificate.Issuer, @"CN=([^,]+)");
                // IsCSD is true whenever the subject has a non-empty OU value.
                response.IsCSD = !string.IsNullOrEmpty(GetCertificateInformation(cerCertificate.Subject, @"OU=([^,]+)"));
            }
            catch (Exception ex)
            {
                response.ErrorMessage = ex.Message;
            }

            return response;
        }

        private string GetCertificateInformation(string certificateItem, string patternToFind)
        {
            Regex regularExpression = new Regex(patternToFind);
            Match match = regularExpression.Match(certificateItem);
            if (!match.Success)
            {
                // A missing field yields an empty string, not null.
                return string.Empty;
            }
            // Groups[0] is the whole match, such as "O=ABC". Splitting it on '=' and taking index
            // 1 yields "ABC", so any text after a second '=' is dropped.
            string[] propertyValue = match.Groups[0].Value.Split('=');
            return propertyValue[1];
        }

        private static string HexToString(string hex)
        {
            byte[] raw = new byte[hex.Length / 2];
            // A string of odd length makes the last Substring throw, and CertificateInformation
            // turns that into ErrorMessage.
            for (int i = 0; i < hex.Length; i += 2)
            {
                string pair = hex.Substring(i, 2);
                raw[i / 2] = byte.Parse(pair, NumberStyles.HexNumber);
            }

            return System.Text.Encoding.UTF8.GetString(raw);
        }
    }
}
