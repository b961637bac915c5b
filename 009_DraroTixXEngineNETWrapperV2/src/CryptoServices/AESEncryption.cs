/*
 * Encrypts bytes with AES under the caller's key and a fresh random IV, and returns the IV
 * followed by the ciphertext so that a decryptor can take the IV from the front.
 */
using System.IO;
using System.Security.Cryptography;

namespace DraroTix.XEngineNETWrapperV2.CryptoServices
{
    public class AESEncryption : ISymmetricEncryption
    {
        public byte[] Encrypt(byte[] toEncrypt, byte[] key)
        {
            using (var aesAlg = new AesCryptoServiceProvider())
            {
                aesAlg.GenerateIV();
                // The key must be a valid AES size (16, 24 or 32 bytes), or the setter throws.
                aesAlg.Key = key;
                using (var ms = new MemoryStream())
                {
                    ms.Write(aesAlg.IV, 0, aesAlg.IV.Length);
                    using (var cs = new CryptoStream(ms, aesAlg.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        cs.Write(toEncrypt, 0, toEncrypt.Length);
                        cs.FlushFinalBlock();
                    }
                    return ms.ToArray();
                }
            }
        }
    }
}
