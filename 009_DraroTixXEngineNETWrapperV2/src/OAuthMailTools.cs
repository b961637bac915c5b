/*
 * Gets, refreshes and uses OAuth tokens to send mail through the Gmail API, exposed to COM
 * callers. GetOAuthToken and RefreshOAuthToken each reload the JSON config, build a request from
 * the application id, a provider id and a registry base directory, and pass it as JSON to
 * ClientOAuth2. A reply without an error code is AES-encrypted under a fixed key name, and that
 * blob is what RefreshOAuthToken, SendGmail and IsAValidSenderVsToken later decrypt. SendGmail
 * builds a MIME message and posts it raw with the stored access token, so a caller gets a token
 * first and refreshes it before it expires. The static constructor preloads bundled assemblies and
 * hooks assembly resolution before any of this runs.
 */
namespace DraroTix.XEngineNETWrapperV2
{
    using MimeKit;
    using Newtonsoft.Json;
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Net;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using PlatformClientOAuth2;
    using System.Runtime.InteropServices;
    using DataContracts;

    /// <summary>
    /// COM gets no generated class interface, so COM clients reach these members only through
    /// IOAuthMailTools.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class OAuthMailTools : IOAuthMailTools, IDisposable
    {
        #region Constructors
        /// <summary>
        /// Loaded again at the start of each token request, and only ApplicationId is read from it,
        /// so edits to the config file take effect on the next call.
        /// </summary>
        private Configuration _config;
        /// <summary>
        /// Local-machine registry key, in the 32-bit view path, whose DirectorioBase value becomes
        /// configPath in both token requests.
        /// </summary>
        private const string SUBKEY_PATH = @"SOFTWARE\WOW6432Node\QuataNia, SA CV\LORLEREL I COMERCIAL SP";

        /// <summary>
        /// Runs once per AppDomain before the first use of the class. The outer catch swallows
        /// every failure, so a missing or broken DLL never makes the type fail to initialise.
        /// </summary>
        static OAuthMailTools()
        {
            try
            {
                var baseDir = AppDomain.CurrentDomain.BaseDirectory;

                // Pre-load critical dependencies (System.Memory etc) forcefully so they are never loaded later via an un-versioned Probe Path
                var systemDlls = new[] { "System.Memory.dll", "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll" };
                // Each listed DLL that exists in the base directory is loaded only if no loaded
                // assembly has the same file name, compared without regard to case.
                foreach (var dllName in systemDlls)
                {
                    var path = Path.Combine(baseDir, dllName);
                    if (File.Exists(path))
                    {
                        bool alreadyLoaded = false;
                        foreach (var loaded in AppDomain.CurrentDomain.GetAssemblies())
                        {
                            // Reading Location can throw for some assemblies, and the empty catch
                            // just skips that one and keeps scanning.
                            try
                            {
                                if (!loaded.IsDynamic && string.Equals(Path.GetFileName(loaded.Location), dllName, StringComparison.OrdinalIgnoreCase))
                                {
                                    alreadyLoaded = true;
                                    break;
                                }
                            }
                            catch { }
                        }
                        if (!alreadyLoaded)
                        {
                            Assembly.LoadFrom(path);
                        }
                    }
                }

                // The Google API libraries get the same check-then-load treatment as the system
                // libraries above.
                var googleDlls = new[] { "Google.Apis.Core.dll", "Google.Apis.Auth.dll", "Google.Apis.dll", "Google.Apis.Gmail.v1.dll" };
                foreach (var dllName in googleDlls)
                {
                    var path = Path.Combine(baseDir, dllName);
                    if (File.Exists(path))
                    {
                        bool alreadyLoaded = false;
                        foreach (var loaded in AppDomain.CurrentDomain.GetAssemblies())
                        {
                            try
                            {
                                if (!loaded.IsDynamic && string.Equals(Path.GetFileName(loaded.Location), dllName, StringComparison.OrdinalIgnoreCase))
                                {
                                    alreadyLoaded = true;
                                    break;
                                }
                            }
                            catch { }
                        }
                        if (!alreadyLoaded)
                        {
                            Assembly.LoadFrom(path);
                        }
                    }
                }

                // Runs only when a normal bind fails. Name keeps just the simple name, so a
                // request for "System.Memory" with any version, culture or key matches
                // System.Memory.dll in the base directory.
                AppDomain.CurrentDomain.AssemblyResolve += (sender, args) =>
                {
                    try
                    {
                        var requestedName = new AssemblyName(args.Name).Name;

                        foreach (var dllName in systemDlls)
                        {
                            if (string.Equals(Path.GetFileNameWithoutExtension(dllName), requestedName, StringComparison.OrdinalIgnoreCase))
                            {
                                var path = Path.Combine(baseDir, dllName);
                                if (File.Exists(path)) return Assembly.LoadFrom(path);
                            }
                        }

                        foreach (var dllName in googleDlls)
                        {
                            if (string.Equals(Path.GetFileNameWithoutExtension(dllName), requestedName, StringComparison.OrdinalIgnoreCase))
                            {
                                var path = Path.Combine(baseDir, dllName);
                                if (File.Exists(path)) return Assembly.LoadFrom(path);
                            }
                        }

                        // Fallback hands back any already-loaded assembly with the same simple
                        // name, whatever its version.
                        foreach (var loaded in AppDomain.CurrentDomain.GetAssemblies())
                        {
                            if (string.Equals(loaded.GetName().Name, requestedName, StringComparison.OrdinalIgnoreCase))
                                return loaded;
                        }
                    }
                    catch { }

                    // Returning null lets the runtime raise its usual load failure.
                    return null;
                };
            }
            catch { }
        }
        #endregion

        /// <summary>
        /// Reads no token. The result is the local time 55 minutes ahead, so a call at 10:20:00
        /// returns that day's date with 11:15:00.
        /// </summary>
        public string GetOAuthTokenExpiresDate()
        {
            return DateTime.Now.AddMinutes(55).ToString("yyyy-MM-dd HH:mm:ss");
        }

        /// <summary>
        /// This method request a Google code authtentication and obatins an a acces token a refresh token and their expireDate 
        /// </summary>
        /// <param name="appKeyToken">string that identfy the DraroTix Application</param>
        /// <param name="providerName">name of the Provider: "Gmail"  </param>
        /// <param name="errorMessage">The error message that ocurred during the execution</param>
        /// <returns>string Json with an acces token encrypted string, their expireDate , refresh token and their expireDate</returns>
        public string GetOAuthToken(string appKeyToken, string providerName, out string errorMessage)
        {
            string result = string.Empty;
            string providerId = string.Empty;
            errorMessage = string.Empty;
            try
            {
                // The config file is looked up next to this assembly, not next to the host
                // executable.
                var assemblyPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                var configFile = Path.Combine(assemblyPath, "xengineNETWrapperV2Config.json");
                this._config = Configuration.Load(configFile);

                // Only "gmail" (in any case, because of ToLower) maps to a provider id. Any other
                // name sends an empty id, and a null name throws into the catch below.
                switch (providerName.ToLower())
                {
                    case "gmail":
                        providerId = "6c6db170-c1b9-4f98-91b7-a6fba4add951";
                        break;
                    default:
                        providerId = string.Empty;
                        break;
                }

                // Trim does not remove NUL characters, so they are stripped first. If the registry
                // key or value is missing, Convert.ToString of null gives an empty configPath.
                var tokenOAuth2Request = new RequestToken
                {
                    appKeyToken = appKeyToken.Replace("\0", string.Empty).Trim(),
                    appId = this._config.ApplicationId,
                    providerId = providerId,
                    providerTypeId = "86dec3a1-13fc-4fe5-afed-5c90bc3fbf3a",
                    configPath = Convert.ToString(GetRegistryLocalMachineKeyValue(SUBKEY_PATH, "DirectorioBase"))
                };

                var objJson = JsonConvert.SerializeObject(tokenOAuth2Request);
                var clientOAuth2 = new ClientOAuth2();
                result = clientOAuth2.GetToken(objJson);

                // A blank reply returns an empty string and leaves errorMessage empty.
                if (string.IsNullOrWhiteSpace(result))
                    return string.Empty;

                // A reply with a non-blank "code" counts as an error. For example,
                // {"title":"Unauthorized","code":"401","detail":"bad key"} gives "Unauthorized:
                // 401 - bad key".
                dynamic model = JsonConvert.DeserializeObject(result);
                if (model == null)
                {
                    return string.Empty;
                }
                else if (model.code != null && !string.IsNullOrWhiteSpace(model.code.ToString()))
                {
                    errorMessage = string.Format("{0}: {1} - {2}", model.title, model.code.ToString(), model.detail.ToString());                    
                    return string.Empty;
                }

                // The whole JSON reply is encrypted. This string is the encryptedOAuthToken the
                // other methods take, and they must decrypt it with the same key name.
                result = new CryptoTools().EncryptTextWithAES("GmailTokenPrivateKey", result);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
            }

            return result;
        }

        /// <summary>
        /// This method try to refresh a new access token from a refresh token
        /// </summary>
        /// <param name="appKeyToken">string that identfy the DraroTix Application</param>
        /// <param name="providerName">name of the Provider: "Gmail"  </param>
        /// <param name="encryptedOAuthToken">string json witch contains an acces token encryuted, their expireDate, refresh token and their expireDate</param>
        /// <param name="errorMessage">The error message that ocurred during the execution</param>
        public string RefreshOAuthToken(string appKeyToken, string providerName, string encryptedOAuthToken, out string errorMessage)
        {
            var result = string.Empty;
            string providerId = string.Empty;
            errorMessage = string.Empty;

            try
            {
                var assemblyPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                var configFile = Path.Combine(assemblyPath, "xengineNETWrapperV2Config.json");
                this._config = Configuration.Load(configFile);


                // Decrypts with the same key name used to encrypt, so the input must come from
                // GetOAuthToken or a previous refresh.
                var oAuthToken = new CryptoTools().DecryptTextWithAES("GmailTokenPrivateKey", encryptedOAuthToken);

                switch (providerName.ToLower())
                {
                    case "gmail":
                        providerId = "6c6db170-c1b9-4f98-91b7-a6fba4add951";
                        break;
                    default:
                        providerId = string.Empty;
                        break;
                }

                // The stored token is checked for a nested error object (error.code, error.title,
                // error.detail), unlike the flat shape checked on service replies.
                dynamic model = JsonConvert.DeserializeObject(oAuthToken);
                if (model == null)
                {
                    return null;
                }
                else if (model.error != null && !string.IsNullOrWhiteSpace(model.error.code.ToString()))
                {
                    errorMessage = string.Format("{0}: {1} - {2}", model.error.title, model.error.code.ToString(), model.error.detail.ToString());
                    return string.Empty;
                }

                // clientId and refreshToken come from the decrypted token. If either property is
                // missing, the dynamic call throws and the catch fills errorMessage.
                var tokenOAuth2Request = new RequestRefreshToken()
                {
                    appKeyToken = appKeyToken.Replace("\0", string.Empty).Trim(),
                    appId = this._config.ApplicationId,
                    providerId = providerId,                    
                    clientId = model.clientId.ToString(),
                    refresh_token = model.refreshToken.ToString(),
                    configPath = Convert.ToString(GetRegistryLocalMachineKeyValue(SUBKEY_PATH, "DirectorioBase"))
                };

                var objJson = JsonConvert.SerializeObject(tokenOAuth2Request);
                var clientOAuth2 = new ClientOAuth2();
                result = clientOAuth2.RefreshToken(objJson);

                if (string.IsNullOrWhiteSpace(result))
                    return string.Empty;

                // The refresh reply gets the same flat error-code check as in GetOAuthToken.
                model = JsonConvert.DeserializeObject(result);
                if (model == null)
                {
                    return string.Empty;
                }
                else if (model.code != null && !string.IsNullOrWhiteSpace(model.code.ToString()))
                {
                    errorMessage = string.Format("{0}: {1} - {2}", model.title, model.code.ToString(), model.detail.ToString());
                    return string.Empty;
                }

                // The new encrypted blob replaces the old one, and callers must store it to use
                // the new access token.
                result = new CryptoTools().EncryptTextWithAES("GmailTokenPrivateKey", result);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
            }

            return result;
        }

        /// <summary>
        /// This method sends a mail using OAuth
        /// </summary>
        /// <param name="mailToReceipts">The email address of the recipient</param>
        /// <param name="mailCcReceipts">The email address of the recipient in copy</param>
        /// <param name="mailBccReceipts">The email address of the recipient in blind copy</param>
        /// <param name="from">The email address of the sender</param>
        /// <param name="subject">The subject of the mail</param>
        /// <param name="message">The mail content in HTML format</param>
        /// <param name="encryptedOAuthToken">The Json encrypted OAuth Token for the sender email address</param>
        /// <param name="jsonAttachments">List of MailAttachment, json format </param>
        /// <param name="errorMessage">The error message that ocurred during the execution</param>
        public bool SendGmail(string mailToReceipts, string mailCcReceipts, string mailBccReceipts, string from, string subject, string message, string encryptedOAuthToken, string jsonAttachments, out string errorMessage)
        {
            // Decrypting and parsing happen before the try, so failures there reach the caller as
            // exceptions instead of filling errorMessage.
            var result = false;
            errorMessage = null;

            // Descriptar token
            var oAuthToken = new CryptoTools().DecryptTextWithAES("GmailTokenPrivateKey", encryptedOAuthToken);

            // Sets TLS 1.2 for the whole process, which affects every later request made through
            // ServicePointManager.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            dynamic model = JsonConvert.DeserializeObject(oAuthToken);
            if (model == null)
            {
                // An empty parse returns false with errorMessage still null.
                return result;
            }

            var mimeMessage = new MimeMessage();
            mimeMessage.From.Add(new MailboxAddress(string.Empty, from));

            if (!string.IsNullOrEmpty(mailToReceipts))
            {
                foreach (var mailReceipt in mailToReceipts.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
                {
                    mimeMessage.To.Add(new MailboxAddress(string.Empty, mailReceipt));
                }
            }

            if (!string.IsNullOrEmpty(mailCcReceipts))
            {
                //Separamos los buzones de los receptores
                foreach (var mailReceipt in mailCcReceipts.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
                {
                    mimeMessage.Cc.Add(new MailboxAddress(string.Empty, mailReceipt));
                }
            }

            if (!string.IsNullOrEmpty(mailBccReceipts))
            {
                // Separamos los buzones de los receptores
                foreach (var mailReceipt in mailBccReceipts.Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries))
                {
                    mimeMessage.Bcc.Add(new MailboxAddress(string.Empty, mailReceipt));
                }
            }

            var bodyBuilder = new BodyBuilder();
            // The body is sent as HTML only, with no plain-text alternative.
            bodyBuilder.HtmlBody = message;

            if (!string.IsNullOrEmpty(jsonAttachments))
            {
                // Each attachment's Content is decoded from base64. MimeKit picks the MIME type
                // from the FileName extension.
                var attachments = JsonConvert.DeserializeObject<List<MailAttachment>>(jsonAttachments);
                foreach (var attachment in attachments)
                {
                    var ms = new MemoryStream(Convert.FromBase64String(attachment.Content));
                    ms.Seek(0, System.IO.SeekOrigin.Begin);
                    bodyBuilder.Attachments.Add(attachment.FileName, ms.ToArray());
                }
            }

            mimeMessage.Subject = subject;
            mimeMessage.Body = bodyBuilder.ToMessageBody();

            try
            {
                // Fix para "El valor "." para NumeroDecimalesSeparador no es válido"
                Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-MX");
                // Both culture settings stay on the calling thread after this method returns.
                Thread.CurrentThread.CurrentUICulture = new CultureInfo("es-MX");

                // Only the access token is used. An expired token fails at the send, and the caller
                // must refresh it first.
                // Passing the sender as the user id means the token must belong to that mailbox or
                // be allowed to send for it.
                var request = WebRequest.Create("https://gmail.googleapis.com/gmail/v1/users/" + Uri.EscapeDataString(from) + "/messages/send");
                request.Method = "POST";
                request.ContentType = "application/json";
                // The bearer value is the accessToken property of the decrypted token JSON.
                request.Headers[HttpRequestHeader.Authorization] = "Bearer " + model.accessToken.ToString();

                // The Gmail API expects the whole RFC 822 message in raw as base64url.
                byte[] message2 = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { raw = Base64UrlEncode(mimeMessage.ToString()) }));
                using (var stream = request.GetRequestStream())
                    stream.Write(message2, 0, message2.Length);
                // The response body is not read. A non-success status makes GetResponse throw a
                // WebException, which the catch turns into errorMessage.
                using (request.GetResponse()) { }

                // Reached only after the request succeeds, so true means the send request
                // succeeded.
                result = true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
            }

            return result;

        }

        /// <summary>
        /// This method encode the "imput" by using base64UrlEncode algorithn
        /// </summary>
        /// <param name="input">plain text to be encoded</param>
        /// <returns>base64UrlEncode encoded string</returns>
        private static string Base64UrlEncode(string input)
        {
            // The text is turned into bytes with the platform default encoding, not with the UTF-8
            // used for the request body.
            var inputBytes = System.Text.Encoding.Default.GetBytes(input);
            // Standard base64 is made URL-safe: "+" becomes "-", "/" becomes "_" and padding is
            // removed, so "ab+/cd==" becomes "ab-_cd".
            return Convert.ToBase64String(inputBytes)
              .Replace("+", "-")
              .Replace("/", "_")
              .Replace("=", "");
        }

        /// <summary>
        /// No resources are held, so Dispose only suppresses finalization.
        /// </summary>
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// This method is used for read a value from register configuration
        /// </summary>
        private object GetRegistryLocalMachineKeyValue(string keyPath, string subKey)
        {
            // Stays null when the key or the value is missing. Callers convert that to an empty
            // string.
            object subKeyValue = null;

            try
            {
                using (Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath))
                {
                    if (rk != null)
                    {
                        subKeyValue = rk.GetValue(subKey);
                    }
                }
            }
            catch (Exception exKey)
            {
                // Errors opening the key, such as denied access, go back to the token methods,
                // whose catch puts the message in errorMessage.
                throw exKey;
            }

            return subKeyValue;
        }

        /// <summary>
        /// Decryption or parse failures throw to the caller. An empty parse returns false.
        /// </summary>
        public bool IsAValidSenderVsToken(string from, string encryptedOAuthToken)
        {
            var oAuthToken = new CryptoTools().DecryptTextWithAES("GmailTokenPrivateKey", encryptedOAuthToken);

            dynamic model = JsonConvert.DeserializeObject(oAuthToken);
            if (model == null)
            {
                return false;
            }

            return model.metadata.email.ToString().ToLower().Equals(from);
        }
    }

}
