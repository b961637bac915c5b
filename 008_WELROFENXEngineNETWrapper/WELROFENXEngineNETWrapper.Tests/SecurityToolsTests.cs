/*
 * Tests CertificateInformation, which reads a certificate file into fields such as RFC,
 * organization, serial number and issuer. TestFiles supplies the test certificate and its expected
 * serial. A missing file must be reported through ErrorMessage, with the fields left null, instead
 * of an exception.
 */
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class SecurityToolsTests
    {
        [Fact]
        public void CertificateInformation_ReadsTheCsdFields()
        {
            using (var files = new TestFiles())
            {
                var info = new SecurityTools().CertificateInformation(files.CerPath);

                Assert.Null(info.ErrorMessage);
                // The Rfc field must hold both identifiers joined by ' / '.
                Assert.Equal("EKU9003173C9 / XIQB891116QE4", info.Rfc);
                Assert.Equal("EMPRESA DE PRUEBA SA", info.Organization);
                Assert.Equal(TestFiles.Serial, info.SerialNumber);
                Assert.Equal("AC DE PRUEBAS", info.IssuerCN);
                Assert.True(info.IsCSD);
            }
        }

        [Fact]
        public void CertificateInformation_MissingFileGivesErrorMessage()
        {
            var info = new SecurityTools().CertificateInformation("/no/existe.cer");

            Assert.False(string.IsNullOrEmpty(info.ErrorMessage));
            Assert.Null(info.Rfc);
        }
    }
}
