/*
 * Prepares the machine the library expects: values under HKLM in the registry, the config JSON
 * beside the library assembly, and HTTP servers on loopback. Host writes keys and config; Listener
 * records and answers requests; GmailRedirect sends Gmail API WebRequests to a Listener. The
 * registry, the config file and GmailRedirect.Target are shared by every test, so each test sets
 * again whatever it relies on.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using DraroTix.XEngineNETWrapperV2;
using Microsoft.Win32;
using Newtonsoft.Json;

namespace DraroTixXEngineNETWrapperV2.Tests
{
    /// <summary>What the host sets up the way the library looks for it: registry keys, config file, servers on 127.0.0.1.</summary>
    internal static class Host
    {
        public const string ComercialKey = @"SOFTWARE\WOW6432Node\Computación en Acción, SA CV\LORLEREL I COMERCIAL SP";
        public const string QuataniaKey = @"SOFTWARE\WOW6432Node\QuataNia, SA CV\LORLEREL I COMERCIAL SP";
        /// <summary>
        /// The library looks for xengineNETWrapperV2Config.json in the folder of its own assembly,
        /// which is found here through CryptoTools.
        /// </summary>
        public static readonly string Dir = Path.GetDirectoryName(typeof(CryptoTools).Assembly.Location);

        /// <summary>
        /// Only missing values are created, so a key kept from an earlier run stays and its
        /// ciphertexts still decrypt; a failed creation throws.
        /// </summary>
        public static void AesKeys(params string[] names)
        {
            using (var key = Registry.LocalMachine.CreateSubKey(ComercialKey))
                foreach (var name in names)
                    if (key.GetValue(name) == null)
                        Assert(new CryptoTools().CreateAESPrivateKey(name, out _));
        }

        /// <summary>
        /// Each call overwrites the whole file; a null testDev serializes as a null TestDev.
        /// </summary>
        public static void Config(string applicationId, object testDev) =>
            File.WriteAllText(Path.Combine(Dir, "xengineNETWrapperV2Config.json"),
                JsonConvert.SerializeObject(new { ApplicationId = applicationId, DocumentSignature = new { ActiveEnvironment = "TestDev", TestDev = testDev } }));

        static void Assert(bool ok) { if (!ok) throw new InvalidOperationException("AES key not created"); }
    }

    /// <summary>A plain HTTP server on 127.0.0.1 that records each request and answers through Reply.</summary>
    internal sealed class Listener : IDisposable
    {
        readonly HttpListener _http = new HttpListener();
        public readonly string Url;
        public readonly List<(string Method, string Path, string Authorization, string Body)> Requests = new List<(string, string, string, string)>();
        public Func<string, string, (int Status, string Body)> Reply;

        public Listener(Func<string, string, (int, string)> reply)
        {
            Reply = reply;
            // Binding port 0 lets the OS pick a free port, which is read and released so
            // HttpListener can take it with a trailing-slash prefix.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Url = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/";
            probe.Stop();
            _http.Prefixes.Add(Url);
            _http.Start();
            // The loop runs on a pool thread and the constructor returns without waiting for it.
            Task.Run(Loop);
        }

        async Task Loop()
        {
            while (_http.IsListening)
            {
                HttpListenerContext c;
                // After Dispose closes the listener, GetContextAsync throws and the loop ends.
                try { c = await _http.GetContextAsync(); } catch { return; }
                string body = new StreamReader(c.Request.InputStream, Encoding.UTF8).ReadToEnd();
                // Locked because entries are appended from the loop's thread while the test thread
                // reads them.
                lock (Requests) Requests.Add((c.Request.HttpMethod, c.Request.Url.AbsolutePath, c.Request.Headers["Authorization"], body));
                // Reply sees the path without its query string, plus the raw body.
                var (status, text) = Reply(c.Request.Url.AbsolutePath, body);
                byte[] bytes = Encoding.UTF8.GetBytes(text);
                c.Response.StatusCode = status;
                c.Response.ContentType = "application/json";
                c.Response.OutputStream.Write(bytes, 0, bytes.Length);
                c.Response.Close();
            }
        }

        public void Dispose() => _http.Close();
    }

    /// <summary>Sends the requests made to the Gmail API to a local listener instead (WebRequest's own prefix registry).</summary>
    internal sealed class GmailRedirect : IWebRequestCreate
    {
        public static string Target;
        /// <summary>
        /// The static constructor runs on first use of the type, such as a To call, and registers
        /// the prefix once.
        /// </summary>
        static GmailRedirect() => WebRequest.RegisterPrefix("https://gmail.googleapis.com/", new GmailRedirect());
        public static void To(string url) => Target = url;
        public WebRequest Create(Uri uri) => WebRequest.CreateHttp(Target + uri.PathAndQuery.TrimStart('/'));
    }
}
