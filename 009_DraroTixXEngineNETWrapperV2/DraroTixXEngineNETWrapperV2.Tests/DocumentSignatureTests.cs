/*
 * Tests DocumentSignatureTools against one local Listener that answers as both the crypto service
 * and the legal-documents service. Services() puts the AES key in the registry, writes the config
 * with every URL encrypted under that key, and returns the listener. Paths under /crypto/ get the
 * test RSA public key as Base64 PEM, and any other path gets a fixed URL reply. Decrypt undoes the
 * library's session-key encryption with the private half of the same pair, so each test can read
 * what was sent. Each test disposes its listener through using.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using DraroTix.XEngineNETWrapperV2;
using Newtonsoft.Json.Linq;
using Xunit;

namespace DraroTixXEngineNETWrapperV2.Tests
{
    public class DocumentSignatureTests
    {
        /// <summary>
        /// One RSA pair for the whole class: the public half is served as the master key and the
        /// private half unwraps TransportKey in Decrypt.
        /// </summary>
        static readonly Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair Keys = CryptoTests.NewRsaKeys();

        static Listener Services(bool tokenFromWebApp = false, string customDocumentsFile = null)
        {
            // AesKeys must run before encrypt below, because the URLs are encrypted with the
            // registry key it ensures.
            Host.AesKeys("LegalDocumentsTokenPrivateKey");
            // Send decodes this Base64 back to PEM text before reading the public key, so the two
            // encodings must match.
            string masterKey = Convert.ToBase64String(Encoding.UTF8.GetBytes(CryptoTests.Pem(Keys.Public)));
            // Routing is by path only: "/crypto/<guid>" gets the key, and every other path, such
            // as /app/firma or /documentos/..., gets the URL JSON.
            var services = new Listener((path, body) => path.StartsWith("/crypto/")
                ? (200, new JObject { ["base64Key"] = masterKey }.ToString())
                : (200, "{\"url\":\"https://firma.ejemplo.mx/documentos/123\"}"));
            Func<string, string> encrypt = url => new CryptoTools().EncryptTextWithAES("LegalDocumentsTokenPrivateKey", url);
            // The Guid makes UrlBaseCryptoService new on every call. Send caches the master key
            // under "MasterKey|" + that URL for 3600, so a repeated URL could serve a key cached
            // in an earlier test and skip this listener's crypto request entirely.
            Host.Config("app-0001", new
            {
                IsAccessTokenFromWebApp = tokenFromWebApp,
                AppKeyToken = "token-web-app",
                UrlAppLegalDocuments = encrypt(services.Url + "app/firma"),
                UrlBaseCryptoService = encrypt(services.Url + "crypto/" + Guid.NewGuid()),
                UrlBaseLegalDocuments = encrypt(services.Url + "documentos"),
                UseCustomDocumentsFile = customDocumentsFile != null,
                CustomDocumentsFilePath = customDocumentsFile
            });
            return services;
        }

        /// <summary>
        /// The wrapped TransportKey is unwrapped with the private key to get the session key, and
        /// that key AES-decrypts the Base64 value of the named field.
        /// </summary>
        static string Decrypt(JToken data, string field) =>
            CryptoTests.AesDecrypt(Convert.FromBase64String((string)data[field]), CryptoTests.Unwrap(Convert.FromBase64String((string)data["TransportKey"]), Keys.Private));

        [Fact]
        public void Configuration_urls_decrypt_with_the_legal_documents_key()
        {
            using (var services = Services())
            {
                // Configuration.Load decrypts the stored URLs, so they must equal the plain
                // listener URLs written by Services().
                var env = Configuration.Load(Path.Combine(Host.Dir, "xengineNETWrapperV2Config.json")).DocumentSignature.TestDev;

                Assert.Equal(services.Url + "app/firma", env.UrlAppLegalDocuments);
                Assert.Equal(services.Url + "documentos", env.UrlBaseLegalDocuments);
            }
        }

        [Fact]
        public void Signature_sends_the_identity_encrypted_under_a_wrapped_session_key()
        {
            using (var services = Services())
            {
                // The status 2 is passed through unchanged as SignatureStatus, and the listener's
                // 200 body comes back as the result.
                string reply = new DocumentSignatureTools().DocumentSignature("token-app", "identidad-1", "SERIE-9", "XAXX010101000", "Contabilidad", "usuario-7", 2);

                Assert.Equal("{\"url\":\"https://firma.ejemplo.mx/documentos/123\"}", reply);
                // Authorization carries the caller's token exactly as given, with no scheme
                // prefix, because Send adds the header verbatim.
                var post = services.Requests.Single(r => r.Path == "/app/firma");
                Assert.Equal("token-app", post.Authorization);
                var body = JObject.Parse(post.Body);
                Assert.Equal(2, (int)body["SignatureStatus"]);
                Assert.Equal("Contabilidad", (string)body["GroupName"]);
                // LicenseId carries the serial number; each field is encrypted separately under
                // the same session key.
                Assert.Equal("XAXX010101000", Decrypt(body["Data"], "RFC"));
                Assert.Equal("SERIE-9", Decrypt(body["Data"], "LicenseId"));
                Assert.Equal("usuario-7", Decrypt(body["Data"], "UserId"));
            }
        }

        [Fact]
        public void Web_app_token_replaces_the_callers_token()
        {
            using (var services = Services(tokenFromWebApp: true))
            {
                // With IsAccessTokenFromWebApp true, Send takes env.AppKeyToken whatever token the
                // caller passes.
                new DocumentSignatureTools().AnyDocumentRejected("token-app", "identidad-1", "SERIE-9", "XAXX010101000", "Contabilidad", "usuario-7");

                Assert.Equal("token-web-app", services.Requests.Single(r => r.Path == "/documentos/AnyDocumentRejected").Authorization);
            }
        }

        [Fact]
        public void Custom_documents_file_answers_the_required_documents()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "[{\"documento\":\"Aviso de privacidad\"}]");
            using (var services = Services(customDocumentsFile: file))
            {
                // With a custom file, the URL delegate yields null and Send returns the file text
                // before any cache lookup or HTTP call, so the listener records no request at all.
                Assert.Equal("[{\"documento\":\"Aviso de privacidad\"}]", new DocumentSignatureTools().AreThereAnyRequiredDocuments("identidad-1", "SERIE-9", "XAXX010101000", "Contabilidad"));
                Assert.Empty(services.Requests);
            }
        }

        [Fact]
        public void Failed_master_key_request_is_answered_as_an_error()
        {
            using (var services = Services())
            {
                // Loop reads Reply on each request, so replacing it here makes every path, the
                // crypto one included, answer 500.
                services.Reply = (path, body) => (500, "{\"detail\":\"sin llave\"}");

                var error = JObject.Parse(new DocumentSignatureTools().DocumentSignature("token-app", "identidad-1", "SERIE-9", "XAXX010101000", "Contabilidad", "usuario-7", 1));

                Assert.Contains("sin llave", (string)error["TechMessage"]);
                // Send returns the Error JSON as soon as the master key fails, before building or
                // posting the signature.
                Assert.DoesNotContain(services.Requests, r => r.Path == "/app/firma");
            }
        }
    }
}
