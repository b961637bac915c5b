// Stand-in for Chilkat.Cert (commercial, not served): a certificate plus its private key, written out as PFX with BouncyCastle.
using System;
using System.IO;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace Chilkat
{
    public class Cert
    {
        private X509Certificate _certificate;
        private AsymmetricKeyParameter _privateKey;

        public string LastErrorText { get; private set; } = "";

        public bool LoadFromBinary(byte[] data)
        {
            try
            {
                _certificate = new X509CertificateParser().ReadCertificate(data)
                    ?? throw new InvalidDataException("No certificate in the data");
                LastErrorText = "";
                return true;
            }
            catch (Exception ex)
            {
                LastErrorText = "LoadFromBinary: " + ex.Message;
                return false;
            }
        }

        public bool SetPrivateKey(PrivateKey privateKey)
        {
            if (_certificate == null || privateKey?.Key == null)
            {
                LastErrorText = "SetPrivateKey: no certificate or no private key loaded";
                return false;
            }
            if (_certificate.GetPublicKey() is RsaKeyParameters pub && privateKey.Key is RsaPrivateCrtKeyParameters priv
                && !(pub.Modulus.Equals(priv.Modulus) && pub.Exponent.Equals(priv.PublicExponent)))
            {
                LastErrorText = "SetPrivateKey: the private key does not match the certificate's public key";
                return false;
            }
            _privateKey = privateKey.Key;
            LastErrorText = "";
            return true;
        }

        /// <summary>
        /// includeCertChain is ignored and only this certificate goes into the PFX; Chilkat adds
        /// the issuer chain when the flag is true.
        /// </summary>
        public bool ExportToPfxFile(string pfxPath, string password, bool includeCertChain)
        {
            try
            {
                if (_certificate == null || _privateKey == null)
                    throw new InvalidOperationException("A certificate and its private key are needed");
                var store = new Pkcs12StoreBuilder().Build();
                var alias = _certificate.SubjectDN.ToString();
                store.SetKeyEntry(alias, new AsymmetricKeyEntry(_privateKey), new[] { new X509CertificateEntry(_certificate) });
                using (var stream = File.Create(pfxPath))
                    store.Save(stream, password.ToCharArray(), new SecureRandom());
                LastErrorText = "";
                return true;
            }
            catch (Exception ex)
            {
                LastErrorText = "ExportToPfxFile: " + ex.Message;
                return false;
            }
        }
    }
}
