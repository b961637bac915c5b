/*
 * Builds a throwaway RSA key pair and a locally issued certificate on disk so that seal and sign
 * tests run without real credentials. The constructor generates a 2048-bit pair, writes a DER
 * certificate and an encrypted PKCS#8 key into a unique temp folder, and exposes their paths.
 * Write adds further fixture files to the same folder, and Dispose removes the folder with
 * everything in it.
 */
using System;
using System.IO;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    /// <summary>
    /// A temporary folder with a CSD-like certificate (.cer, DER) and its password-protected PKCS#8 key (.key, DER).
    /// </summary>
    public sealed class TestFiles : IDisposable
    {
        public const string Password = "12345678a";
        /// <summary>
        /// The certificate serial as text; the certificate stores the character codes as the
        /// number, so readers can recover this exact string.
        /// </summary>
        public const string Serial = "00001000000500000001";

        public TestFiles()
        {
            // A new GUID per instance gives each fixture its own folder.
            Folder = Path.Combine(Path.GetTempPath(), "welrofen-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
            var random = new SecureRandom();
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(random, 2048));
            var pair = generator.GenerateKeyPair();

            var subject = new X509Name("CN=EMPRESA DE PRUEBA, O=EMPRESA DE PRUEBA SA, OID.2.5.4.45=EKU9003173C9 / XIQB891116QE4, OU=Sucursal 1");
            var certGenerator = new X509V3CertificateGenerator();
            var hex = "";
            // Each character becomes its two-digit hex code, so '0' gives "30". The serial
            // number's bytes therefore spell the ASCII text of Serial.
            foreach (var c in Serial) hex += ((int)c).ToString("x2");
            certGenerator.SetSerialNumber(new BigInteger(hex, 16));
            certGenerator.SetIssuerDN(new X509Name("CN=AC DE PRUEBAS, O=SERVICIO DE PRUEBAS"));
            certGenerator.SetSubjectDN(subject);
            // Validity starts a day back, so the certificate is already valid when the tests run,
            // and it ends four years ahead.
            certGenerator.SetNotBefore(DateTime.UtcNow.Date.AddDays(-1));
            certGenerator.SetNotAfter(DateTime.UtcNow.Date.AddYears(4));
            certGenerator.SetPublicKey(pair.Public);
            var cert = certGenerator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", pair.Private, random));
            CerPath = Path.Combine(Folder, "csd.cer");
            File.WriteAllBytes(CerPath, cert.GetEncoded());

            // Encrypts the private key under Password with a fixed eight-byte salt and 2048
            // iterations, giving the DER bytes that a .key file holds.
            var encrypted = PrivateKeyFactory.EncryptKey("PBEwithSHA-1and3-keyTripleDES-CBC", Password.ToCharArray(), new byte[] { 1, 2, 3, 4, 5, 6, 7, 8 }, 2048, pair.Private);
            KeyPath = Path.Combine(Folder, "csd.key");
            File.WriteAllBytes(KeyPath, encrypted);
        }

        public string Folder { get; }
        public string CerPath { get; }
        public string KeyPath { get; }

        /// <summary>
        /// Writes text into the fixture folder, overwriting any file of the same name, and returns
        /// the full path.
        /// </summary>
        public string Write(string name, string content)
        {
            var path = Path.Combine(Folder, name);
            File.WriteAllText(path, content);
            return path;
        }

        public void Dispose()
        {
            // An IOException during deletion, such as one from a file still in use, is ignored so
            // that it does not fail the test.
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }
}
