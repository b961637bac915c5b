/*
 * Helpers for hybrid encryption: they turn a PEM public key into RSAParameters, generate a random
 * session key, encrypt data with it, and wrap that key with RSA. Encrypt and WrapKey choose an
 * implementation from static tables that map each enum value to a factory. Only AES and
 * RSA_OAEP_256 have entries, so the other asymmetric values end in NotSupportedException.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.OpenSsl;

namespace DraroTix.XEngineNETWrapperV2.CryptoServices
{
    public static class CryptoRSA
	{
        /// <summary>
        /// Expects PEM text that PemReader can read; if the object read is not an RsaKeyParameters,
        /// the cast throws InvalidCastException.
        /// </summary>
        public static RSAParameters PublicKeyFromBase64(this string publicKeyString)
        {
            RSAParameters rsaParameters = new RSAParameters();
            using (StringReader publicKeyReader = new StringReader(publicKeyString))
            {
                PemReader pemReader = new PemReader(publicKeyReader);
                AsymmetricKeyParameter keyParam = (AsymmetricKeyParameter)pemReader.ReadObject();
                RsaKeyParameters publicKeyParams = (RsaKeyParameters)keyParam;
                rsaParameters = publicKeyParams.PublicKeyRSAKeyParametersToRSAParameters();
            }
            return rsaParameters;
        }        
        
		/// <summary>
		/// ToByteArrayUnsigned drops BigInteger's sign byte and leaves the big-endian magnitude
		/// that RSAParameters expects.
		/// </summary>
		public static RSAParameters PublicKeyRSAKeyParametersToRSAParameters(this RsaKeyParameters publicKey)
        {
            return new RSAParameters
            {
                Modulus = publicKey.Modulus.ToByteArrayUnsigned(),
                Exponent = publicKey.Exponent.ToByteArrayUnsigned()
            };
        }		
		
        /// <summary>
        /// The default of 32 bytes gives a 256-bit key, which AESEncryption accepts as AES-256.
        /// </summary>
        public static byte[] GenerateSessionKey(int keyLength = 32)
        {
            return GenerateRandomNumber(keyLength);
        }

        public static byte[] GenerateRandomNumber(int length)
        {
            using (var randomNumberGenerator = new RNGCryptoServiceProvider())
            {
                var randomNumber = new byte[length];
                randomNumberGenerator.GetBytes(randomNumber);
                return randomNumber;
            }
        }

        /// <summary>
        /// Every failure is rethrown as NotSupportedException naming the algorithm, including a bad
        /// key length reported by the AES service, and the original exception is not attached.
        /// </summary>
        public static byte[] Encrypt(byte[] toEncrypt, byte[] sessionKey, SymmetricEncryptionAlgorithm algorithm = SymmetricEncryptionAlgorithm.AES, string paramName = "plain text")
        {
            try
            {
                ISymmetricEncryption service = _symmetricStrategies[algorithm]();
                return service.Encrypt(toEncrypt, sessionKey);
            }
            catch (Exception)
            {
                throw new NotSupportedException($"SymmetricEncryptionAlgorithm: {algorithm} not supported.");
            }
        }
        
		/// <summary>
		/// Only a missing table entry becomes NotSupportedException; RSA1_5, for example, has no
		/// factory. A CryptographicException is rethrown unchanged.
		/// </summary>
		public static byte[] WrapKey(byte[] sessionKey, RSAParameters publicKey, AsymmetricEncryptionAlgorithm algorithm = AsymmetricEncryptionAlgorithm.RSA_OAEP_256)
        {
            byte[] wrappedKey = new byte[0];
            try
            {
                IRSAEncryption service = _asymmetricStrategies[algorithm]();
                wrappedKey = service.Encrypt(sessionKey, publicKey);
            }
            catch (KeyNotFoundException)
            {
                throw new NotSupportedException($"AsymmetricEncryptionAlgorithm: {algorithm} not supported.");
            }
            catch (CryptographicException)
            {
                throw;
            }
            return wrappedKey;
        }
        public enum AsymmetricEncryptionAlgorithm
        {
            RSA_OAEP, RSA1_5, RSA_OAEP_256
        }
        public enum SymmetricEncryptionAlgorithm
        {
            AES
        }

        /// <summary>
        /// Each lookup calls the factory, so every encryption gets a new service instance.
        /// </summary>
        private static Dictionary<SymmetricEncryptionAlgorithm, Func<ISymmetricEncryption>> _symmetricStrategies =
                    new Dictionary<SymmetricEncryptionAlgorithm, Func<ISymmetricEncryption>>
                    {
                        { SymmetricEncryptionAlgorithm.AES, () => { return new AESEncryption(); } }
                    }
        ;

        private static Dictionary<AsymmetricEncryptionAlgorithm, Func<IRSAEncryption>> _asymmetricStrategies =
                    new Dictionary<AsymmetricEncryptionAlgorithm, Func<IRSAEncryption>>
                    {
                        { AsymmetricEncryptionAlgorithm.RSA_OAEP_256, () => { return new RSAOAEP256Encryption(); } }
                    }
        ;
    }
}
