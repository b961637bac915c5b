/*
 * Encrypts bytes with RSA-OAEP using SHA-256 through BouncyCastle, after rebuilding a BouncyCastle
 * public key from .NET RSAParameters.
 */
using System.Security.Cryptography;

namespace DraroTix.XEngineNETWrapperV2.CryptoServices
{
	public class RSAOAEP256Encryption : IRSAEncryption
    {
        public byte[] Encrypt(byte[] toEncrypt, RSAParameters publicKey)
        {
            // BouncyCastle's OAEP with SHA-256 (MGF1 SHA-256) runs on every platform, CNG or not.
            var rsa = new Org.BouncyCastle.Crypto.Encodings.OaepEncoding(new Org.BouncyCastle.Crypto.Engines.RsaEngine(), new Org.BouncyCastle.Crypto.Digests.Sha256Digest());
            // BigInteger(1, bytes) reads the modulus and exponent as positive big-endian numbers,
            // and false marks the key as public.
            rsa.Init(true, new Org.BouncyCastle.Crypto.Parameters.RsaKeyParameters(false, new Org.BouncyCastle.Math.BigInteger(1, publicKey.Modulus), new Org.BouncyCastle.Math.BigInteger(1, publicKey.Exponent)));
            // This is a single block, so the input must fit: a 2048-bit key allows 256 − 2·32 − 2
            // = 190 bytes, and a 32-byte session key fits.
            return rsa.ProcessBlock(toEncrypt, 0, toEncrypt.Length);
        }
    } 
}
