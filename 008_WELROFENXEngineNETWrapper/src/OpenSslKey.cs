using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace WELROFEN.XEngineNETWrapper
{
    /// <summary>
    /// Reads a password-protected PKCS#8 private key (the DER .key file of a CSD).
    /// </summary>
    public static class OpenSslKey
    {
        /// <summary>
        /// Returns null when the password is wrong or the bytes are not an encrypted RSA key.
        /// </summary>
        public static RSACryptoServiceProvider DecodeEncryptedPrivateKeyInfo(byte[] encpkcs8, SecureString secpswd)
        {
            var unmanaged = Marshal.SecureStringToGlobalAllocUnicode(secpswd);
            var password = Marshal.PtrToStringUni(unmanaged).ToCharArray();
            Marshal.ZeroFreeGlobalAllocUnicode(unmanaged);
            try
            {
                if (!(PrivateKeyFactory.DecryptKey(password, encpkcs8) is RsaPrivateCrtKeyParameters key)) return null;
                var rsa = new RSACryptoServiceProvider();
                rsa.ImportParameters(DotNetUtilities.ToRSAParameters(key));
                return rsa;
            }
            catch (Exception)
            {
                return null;
            }
            finally
            {
                Array.Clear(password, 0, password.Length);
            }
        }
    }
}
