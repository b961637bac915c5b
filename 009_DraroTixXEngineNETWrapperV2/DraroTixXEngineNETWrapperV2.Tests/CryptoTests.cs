/*
 * Tests the registry-backed AES helpers of CryptoTools and the hybrid scheme in CryptoRSA. In that
 * scheme a random session key is wrapped with RSA-OAEP and the data is encrypted with AES under
 * it. BouncyCastle generates the test keys and independently unwraps and decrypts, so the checks
 * do not reuse the code under test. Test parallelization is disabled for the whole assembly.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using DraroTix.XEngineNETWrapperV2;
using DraroTix.XEngineNETWrapperV2.CryptoServices;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Encodings;
using Org.BouncyCastle.Crypto.Engines;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Security;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DraroTixXEngineNETWrapperV2.Tests
{
    public class CryptoTests
    {
        /// <summary>
        /// Generates a fresh 2048-bit RSA pair on each call.
        /// </summary>
        internal static AsymmetricCipherKeyPair NewRsaKeys()
        {
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(new SecureRandom(), 2048));
            return generator.GenerateKeyPair();
        }

        /// <summary>
        /// Writes the key as PEM text, which is the form these tests pass to PublicKeyFromBase64.
        /// </summary>
        internal static string Pem(AsymmetricKeyParameter key)
        {
            var text = new StringWriter();
            new PemWriter(text).WriteObject(key);
            return text.ToString();
        }

        internal static byte[] Unwrap(byte[] wrapped, AsymmetricKeyParameter privateKey)
        {
            // RSA with OAEP padding and SHA-256; Init(false) selects decryption with the private
            // key.
            var oaep = new OaepEncoding(new RsaEngine(), new Sha256Digest());
            oaep.Init(false, privateKey);
            return oaep.ProcessBlock(wrapped, 0, wrapped.Length);
        }

        /// <summary>
        /// Treats the first 16 bytes as the IV and decrypts the rest, the layout the session-key
        /// test expects from CryptoRSA.Encrypt.
        /// </summary>
        internal static string AesDecrypt(byte[] ivAndCipher, byte[] key)
        {
            using (var aes = Aes.Create())
            using (var decryptor = aes.CreateDecryptor(key, ivAndCipher.Take(16).ToArray()))
                return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(ivAndCipher, 16, ivAndCipher.Length - 16));
        }

        [Fact]
        public void Aes_text_round_trips_with_the_registry_key()
        {
            Host.AesKeys("XEngineTestsPrivateKey");
            var tools = new CryptoTools();

            string encrypted = tools.EncryptTextWithAES("XEngineTestsPrivateKey", "Texto con acentos: ñandú");

            Assert.Equal("Texto con acentos: ñandú", tools.DecryptTextWithAES("XEngineTestsPrivateKey", encrypted));
            // Encrypting the same text twice gives different output, so encryption is not
            // deterministic.
            Assert.NotEqual(encrypted, tools.EncryptTextWithAES("XEngineTestsPrivateKey", "Texto con acentos: ñandú"));
        }

        [Fact]
        public void Created_aes_key_is_stored_as_a_256_bit_key_under_its_name()
        {
            // Deletes any leftover value first, with false meaning no error if it is missing, so
            // creation starts from scratch.
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Host.ComercialKey))
                key.DeleteValue("XEngineTestsNewKey", false);

            // The out error becomes the assertion message if creation fails.
            Assert.True(new CryptoTools().CreateAESPrivateKey("XEngineTestsNewKey", out string error), error);

            using (var key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Host.ComercialKey))
                Assert.Equal(32, Convert.FromBase64String((string)key.GetValue("XEngineTestsNewKey")).Length);
        }

        [Fact]
        public void Session_key_is_wrapped_with_rsa_oaep_256_and_encrypts_the_data()
        {
            var keys = NewRsaKeys();
            RSAParameters publicKey = Pem(keys.Public).PublicKeyFromBase64();
            byte[] sessionKey = CryptoRSA.GenerateSessionKey();

            // Wraps with the default algorithm, which must be OAEP with SHA-256 because that is
            // how the test unwraps it.
            byte[] wrapped = CryptoRSA.WrapKey(sessionKey, publicKey);
            byte[] encrypted = CryptoRSA.Encrypt(Encoding.UTF8.GetBytes("datos"), sessionKey);

            Assert.Equal(sessionKey, Unwrap(wrapped, keys.Private));
            // The output is the IV followed by AES ciphertext under the session key.
            Assert.Equal("datos", AesDecrypt(encrypted, sessionKey));
        }

        [Fact]
        public void Only_rsa_oaep_256_wraps_keys()
        {
            RSAParameters publicKey = Pem(NewRsaKeys().Public).PublicKeyFromBase64();

            // Plain RSA_OAEP is rejected with NotSupportedException.
            Assert.Throws<NotSupportedException>(() => CryptoRSA.WrapKey(new byte[32], publicKey, CryptoRSA.AsymmetricEncryptionAlgorithm.RSA_OAEP));
        }

        [Fact]
        public void Bad_session_key_length_is_not_supported()
        {
            // A 5-byte key is not a valid AES size, so Encrypt throws NotSupportedException
            // instead of encrypting.
            Assert.Throws<NotSupportedException>(() => CryptoRSA.Encrypt(new byte[4], new byte[5]));
        }

        [Fact]
        public void Unreachable_key_service_is_answered_as_an_error()
        {
            // Nothing listens on loopback port 1, so the call fails; it must return an empty key
            // with an error instead of throwing.
            string masterKey = new CryptoService().GetMasterKeyBritevexNube("http://127.0.0.1:1/crypto", "token-app", out var error);

            Assert.Equal(string.Empty, masterKey);
            Assert.NotNull(error);
        }
    }
}
