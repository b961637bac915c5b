/*
 * Tests XmlTools' sealing, signing, complement transformation and schema validation against the
 * fixture certificate and key. Each test writes a small XSLT or XSD into the fixture folder and
 * calls one XmlTools method. It then checks the result independently with .NET's RSA and SignedXml
 * classes. xUnit creates the class once per fact, so every test gets its own TestFiles, and
 * Dispose deletes it afterwards.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class XmlToolsTests : IDisposable
    {
        /// <summary>
        /// A minimal stylesheet that produces a pipe-delimited original string. For a Comprobante
        /// root in either namespace it emits Version, Serie and Total between double pipes; for a
        /// TimbreFiscalDigital root it emits Version and UUID.
        /// </summary>
        private const string Xslt = @"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'
  xmlns:cfdi='http://www.sat.gob.mx/cfd/4' xmlns:cfdi3='http://www.sat.gob.mx/cfd/3' xmlns:tfd='http://www.sat.gob.mx/TimbreFiscalDigital'>
  <xsl:output method='text'/>
  <xsl:template match='/cfdi:Comprobante|/cfdi3:Comprobante'>||<xsl:value-of select='@Version'/>|<xsl:value-of select='@Serie'/>|<xsl:value-of select='@Total'/>||</xsl:template>
  <xsl:template match='/tfd:TimbreFiscalDigital'>||<xsl:value-of select='@Version'/>|<xsl:value-of select='@UUID'/>||</xsl:template>
</xsl:stylesheet>";

        private readonly TestFiles _files = new TestFiles();
        private readonly XmlTools _tools = new XmlTools();

        public void Dispose() => _files.Dispose();

        /// <summary>
        /// Builds a self-closing Comprobante root, where ns picks the namespace suffix. The Serie
        /// value holds an escaped ampersand, so the tests can check that it is unescaped in the
        /// original string.
        /// </summary>
        private static string Cfdi(string version, string ns) =>
            $"<cfdi:Comprobante xmlns:cfdi='http://www.sat.gob.mx/cfd/{ns}' Version='{version}' Serie='A&amp;B' Total='116.00'/>";

        [Fact]
        public void ApplySealToDocument_SignsTheOriginalStringWithSha256()
        {
            var xslt = _files.Write("cadena.xslt", Xslt);

            // The trailing arguments 0 and "4.0" are passed explicitly here, while the SHA-1 test
            // leaves them at their defaults.
            var response = _tools.ApplySealToDocument(Cfdi("4.0", "4"), xslt, _files.KeyPath, _files.CerPath, TestFiles.Password, 0, "4.0");

            Assert.Null(response.ErrorMessage);
            // The escaped "A&amp;B" comes out as "A&B", which shows that the XSLT output, not the
            // raw attribute text, is what gets signed.
            Assert.Equal("||4.0|A&B|116.00||", response.OriginalString);
            // CertifyNumber equals Serial because the fixture stored the serial as character
            // codes.
            Assert.Equal(TestFiles.Serial, response.CertifyNumber);
            var cert = new X509Certificate2(Convert.FromBase64String(response.Certify));
            var rsa = (RSA)cert.PublicKey.Key;
            // The seal must verify as a PKCS#1 v1.5 signature over the UTF-8 bytes of the original
            // string, hashed with SHA-256, using the key from the returned Base64 certificate.
            Assert.True(rsa.VerifyData(Encoding.UTF8.GetBytes(response.OriginalString), Convert.FromBase64String(response.DigitalSeal), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
        }

        [Fact]
        public void ApplySealToDocument_Version32UsesSha1()
        {
            var xslt = _files.Write("cadena.xslt", Xslt);

            // Version 3.2 in the 3 namespace, with the optional arguments left at their defaults.
            var response = _tools.ApplySealToDocument(Cfdi("3.2", "3"), xslt, _files.KeyPath, _files.CerPath, TestFiles.Password);

            var rsa = (RSA)new X509Certificate2(_files.CerPath).PublicKey.Key;
            // This is the same check as the SHA-256 test but with SHA-1, so the hash algorithm
            // follows the document version.
            Assert.True(rsa.VerifyData(Encoding.UTF8.GetBytes(response.OriginalString), Convert.FromBase64String(response.DigitalSeal), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1));
        }

        [Fact]
        public void ApplySealToDocument_WrongPasswordIsReported()
        {
            var xslt = _files.Write("cadena.xslt", Xslt);

            var response = _tools.ApplySealToDocument(Cfdi("4.0", "4"), xslt, _files.KeyPath, _files.CerPath, "otra", 0, "4.0");

            // A wrong password yields no seal and a Spanish message about the certificate key
            // password, not an exception.
            Assert.Null(response.DigitalSeal);
            Assert.Contains("Contraseña de llave de certificado incorrecto", response.ErrorMessage);
        }

        [Fact]
        public void GetTfdOriginalString_TransformsTheLastComplement()
        {
            var xslt = _files.Write("cadena.xslt", Xslt);
            // The TimbreFiscalDigital sits inside Complemento. The expected output matches the
            // stylesheet's second template, so the method transforms that element as a root of its
            // own.
            var xml = "<cfdi:Comprobante xmlns:cfdi='http://www.sat.gob.mx/cfd/3' Version='3.3'><cfdi:Complemento>" +
                      "<tfd:TimbreFiscalDigital xmlns:tfd='http://www.sat.gob.mx/TimbreFiscalDigital' Version='1.1' UUID='6F9A1C2E-0000-4000-8000-000000000001'/>" +
                      "</cfdi:Complemento></cfdi:Comprobante>";

            Assert.Equal("||1.1|6F9A1C2E-0000-4000-8000-000000000001||", _tools.GetTfdOriginalString(xml, xslt));
        }

        [Fact]
        public void ApplySignToDocument_ProducesAValidEnvelopedSignature()
        {
            // The signed document comes back Base64-encoded, and errors are reported through the
            // out parameter.
            var signed = _tools.ApplySignToDocument("<Documento><Dato>1</Dato></Documento>", _files.CerPath, _files.KeyPath, TestFiles.Password, out var error);

            Assert.Null(error);
            var doc = new XmlDocument { PreserveWhitespace = false };
            // The decoded text is loaded without preserved whitespace, and then the Signature
            // element is found by its XML-DSig namespace.
            doc.LoadXml(Encoding.Default.GetString(Convert.FromBase64String(signed)));
            var signedXml = new SignedXml(doc);
            signedXml.LoadXml((XmlElement)doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            // With verifySignatureOnly set to true, CheckSignature checks the signature against
            // the fixture certificate's key without validating a certificate chain.
            Assert.True(signedXml.CheckSignature(new X509Certificate2(_files.CerPath), true));
        }

        [Fact]
        public void ApplySignToDocument_WrongPasswordReturnsNull()
        {
            var signed = _tools.ApplySignToDocument("<Documento/>", _files.CerPath, _files.KeyPath, "otra", out var error);

            // A wrong password gives a null document and a non-empty error.
            Assert.Null(signed);
            Assert.False(string.IsNullOrEmpty(error));
        }

        [Fact]
        public void ValidateXmlVsXsd_ReportsValidAndInvalidDocuments()
        {
            // The schema has one Pago element whose required Monto attribute must be a decimal.
            var xsd = _files.Write("doc.xsd", @"<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'>
  <xs:element name='Pago'><xs:complexType><xs:attribute name='Monto' type='xs:decimal' use='required'/></xs:complexType></xs:element>
</xs:schema>");

            // A valid document yields the fixed text "XML Válido", and the invalid "diez" yields a
            // message that names the Monto attribute.
            Assert.Equal("XML Válido", _tools.ValidateXmlVsXsd("<Pago Monto='10.50'/>", xsd));
            var message = _tools.ValidateXmlVsXsd("<Pago Monto='diez'/>", xsd);
            Assert.NotEqual("XML Válido", message);
            Assert.Contains("Monto", message);
        }
    }
}
