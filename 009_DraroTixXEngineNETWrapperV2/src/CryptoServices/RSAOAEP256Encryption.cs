using System.Security.Cryptography;

namespace DraroTix.XEngineNETWrapperV2.CryptoServices
{
	public class RSAOAEP256Encryption : IRSAEncryption
    {
        public byte[] Encrypt(byte[] toEncrypt, RSAParameters publicKey)
        {
            // RSACng is used because OAEP with SHA-256 needs CNG.
            using (RSACng rsa = new RSACng())
            {
                rsa.ImportParameters(publicKey);
                return rsa.Encrypt(toEncrypt, RSAEncryptionPadding.OaepSHA256);
            }
        }
    } 
}
