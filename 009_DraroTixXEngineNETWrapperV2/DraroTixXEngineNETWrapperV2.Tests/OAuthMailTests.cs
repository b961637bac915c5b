/*
 * Tests OAuthMailTools against local Listeners. One stands in for the OAuth broker, whose URL the
 * library reads from PlatformClientOAuth2.json in the folder named by the registry value
 * DirectorioBase. Another stands in for the Gmail API through GmailRedirect. Tokens travel
 * AES-encrypted under the GmailTokenPrivateKey registry key, so the tests use CryptoTools both to
 * build their inputs and to read the results.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using DraroTix.XEngineNETWrapperV2;
using Microsoft.Win32;
using MimeKit;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace DraroTixXEngineNETWrapperV2.Tests
{
    public class OAuthMailTests
    {
        /// <summary>
        /// Carries what the refresh request must repeat (refreshToken, clientId) and the metadata
        /// email that sender checks compare against.
        /// </summary>
        const string Token = "{\"accessToken\":\"ya29.acceso\",\"refreshToken\":\"1//refresco\",\"clientId\":\"cliente-1\",\"metadata\":{\"email\":\"ventas@ejemplo.mx\"}}";

        /// <summary>
        /// Config supplies the ApplicationId that the broker request carries as appId; its TestDev
        /// is left null.
        /// </summary>
        static Listener Broker(Func<string, string, (int, string)> reply)
        {
            Host.AesKeys("GmailTokenPrivateKey");
            Host.Config("app-0001", null);
            var broker = new Listener(reply);
            // One fixed temp folder for all tests; its JSON is rewritten with each new broker URL.
            string configPath = Path.Combine(Path.GetTempPath(), "xengine-tests-base");
            Directory.CreateDirectory(configPath);
            File.WriteAllText(Path.Combine(configPath, "PlatformClientOAuth2.json"), JsonConvert.SerializeObject(new { BrokerUrl = broker.Url }));
            using (var key = Registry.LocalMachine.CreateSubKey(Host.QuataniaKey))
                key.SetValue("DirectorioBase", configPath);
            return broker;
        }

        [Fact]
        public void Token_is_requested_and_refreshed_through_the_broker()
        {
            // /token gets Token, and any other path (the refresh) gets the same JSON with the
            // access token swapped to ya29.nuevo.
            using (var broker = Broker((path, body) => (200, path == "/token" ? Token : Token.Replace("ya29.acceso", "ya29.nuevo"))))
            {
                var tools = new OAuthMailTools();

                string encrypted = tools.GetOAuthToken("llave-app", "Gmail", out string error);
                string refreshed = tools.RefreshOAuthToken("llave-app", "Gmail", encrypted, out string refreshError);

                // Concatenation passes only when both error outputs are empty or null.
                Assert.Equal("", error + refreshError);
                Assert.Equal(Token, new CryptoTools().DecryptTextWithAES("GmailTokenPrivateKey", encrypted));
                Assert.Contains("ya29.nuevo", new CryptoTools().DecryptTextWithAES("GmailTokenPrivateKey", refreshed));
                // The refreshed token's metadata email equals this sender, so the check is
                // expected to hold.
                Assert.True(tools.IsAValidSenderVsToken("ventas@ejemplo.mx", refreshed));
                // Requests are in arrival order: index 0 is the token request and index 1 the
                // refresh.
                var request = JObject.Parse(broker.Requests[0].Body);
                Assert.Equal("app-0001", (string)request["appId"]);
                Assert.Equal("6c6db170-c1b9-4f98-91b7-a6fba4add951", (string)request["providerId"]);
                var refresh = JObject.Parse(broker.Requests[1].Body);
                Assert.Equal("/refresh", broker.Requests[1].Path);
                Assert.Equal("1//refresco", (string)refresh["refresh_token"]);
                Assert.Equal("cliente-1", (string)refresh["clientId"]);
            }
        }

        [Fact]
        public void Broker_error_reply_is_reported_and_no_token_returned()
        {
            // The expected message is "title: code - detail" built from this body.
            using (Broker((path, body) => (400, "{\"code\":\"E401\",\"title\":\"No autorizado\",\"detail\":\"Llave de aplicación inválida\"}")))
            {
                string result = new OAuthMailTools().GetOAuthToken("llave-mala", "Gmail", out string error);

                // Failure gives an empty string, not null.
                Assert.Equal("", result);
                Assert.Equal("No autorizado: E401 - Llave de aplicación inválida", error);
            }
        }

        [Fact]
        public void Mail_with_attachments_is_sent_with_the_access_token()
        {
            // Without the broker, the test builds the encrypted token directly from Token.
            Host.AesKeys("GmailTokenPrivateKey");
            string encrypted = new CryptoTools().EncryptTextWithAES("GmailTokenPrivateKey", Token);
            string attachments = JsonConvert.SerializeObject(new[]
            {
                new { FileName = "factura.xml", Content = Convert.ToBase64String(Encoding.UTF8.GetBytes("<cfdi/>")) },
                new { FileName = "factura.pdf", Content = Convert.ToBase64String(new byte[] { 37, 80, 68, 70 }) }
            });

            using (var gmail = new Listener((path, body) => (200, "{\"id\":\"1\"}")))
            {
                // Must run before SendGmail so its requests reach this listener and not the real
                // API.
                GmailRedirect.To(gmail.Url);
                // The two recipients are split at ';', which is why message.To counts 2.
                bool sent = new OAuthMailTools().SendGmail("cliente@ejemplo.mx;otro@ejemplo.mx", null, null, "ventas@ejemplo.mx", "Factura", "<b>Gracias</b>", encrypted, attachments, out string error);

                Assert.True(sent, error);
                var request = gmail.Requests.Single();
                Assert.Equal("/gmail/v1/users/ventas@ejemplo.mx/messages/send", request.Path);
                Assert.Equal("Bearer ya29.acceso", request.Authorization);
                string raw = (string)JObject.Parse(request.Body)["raw"];
                // raw is Base64url without padding, so '-' and '_' go back to '+' and '/' and '='
                // pads to a multiple of 4: a length of 10 gets (4 - 2) % 4 = 2, and a length of 12
                // gets 0.
                raw = raw.Replace('-', '+').Replace('_', '/').PadRight(raw.Length + (4 - raw.Length % 4) % 4, '=');
                var message = MimeMessage.Load(new MemoryStream(Convert.FromBase64String(raw)));
                Assert.Equal(2, message.To.Count);
                // Attachment names come back in the order given in the JSON.
                Assert.Equal(new[] { "factura.xml", "factura.pdf" }, message.Attachments.Select(a => a.ContentDisposition.FileName));
            }
        }

        [Fact]
        public void Gmail_rejection_is_reported()
        {
            Host.AesKeys("GmailTokenPrivateKey");
            string encrypted = new CryptoTools().EncryptTextWithAES("GmailTokenPrivateKey", Token);

            using (var gmail = new Listener((path, body) => (401, "{\"error\":{\"code\":401}}")))
            {
                GmailRedirect.To(gmail.Url);
                // A null attachments argument is accepted.
                bool sent = new OAuthMailTools().SendGmail("cliente@ejemplo.mx", null, null, "ventas@ejemplo.mx", "Factura", "x", encrypted, null, out string error);

                Assert.False(sent);
                Assert.Contains("401", error);
            }
        }
    }
}
