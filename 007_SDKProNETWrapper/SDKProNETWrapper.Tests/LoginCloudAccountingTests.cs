/*
 * Drives frmLoginCloudAccounting against a local HttpListener that plays the sign-in page. The
 * form opens URLAuthorization, and the server redirects /authorize to a callback URL that carries
 * a code. The tests check what the form raises and which path it requested. Both tests run on Ui's
 * STA thread inside the WinForms collection, so they run one after another.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using SDKPro.Models.CloudAccounting;
using Xunit;

namespace SDKProNETWrapper.Tests
{
    [Collection("WinForms")]
    public class LoginCloudAccountingTests
    {
        /// <summary>A loopback sign-in page: the authorize address answers with a redirect that carries the code.</summary>
        private static string StartAuthorizeServer(Action<string> seen)
        {
            // A TcpListener bound to port 0 gets a free port from the OS, and the port is released
            // so that HttpListener can claim it.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string root = "http://127.0.0.1:" + port + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(root);
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    // GetContext blocks until a request arrives. Each request is reported to seen
                    // before any reply is written, and any path other than /authorize gets an
                    // empty default response.
                    var ctx = listener.GetContext();
                    seen(ctx.Request.RawUrl);
                    if (ctx.Request.Url.AbsolutePath.EndsWith("/authorize"))
                    {
                        ctx.Response.StatusCode = 302;
                        ctx.Response.RedirectLocation = root + "callback?code=AUTH-CODE-1";
                    }
                    ctx.Response.Close();
                }
            }) { IsBackground = true }.Start();
            // The returned template keeps a {0} slot in its first path segment, which the form
            // fills for each environment, as the second test's expected prefix shows.
            return root + "{0}/authorize?p=b2c_1a_signup_signin";
        }

        [Fact]
        public void Login_RedirectWithCode_RaisesAuthenticatedWithTheCode()
        {
            string url = StartAuthorizeServer(_ => { });
            AuthorizationCodeArgs got = null;

            Ui.Run(u =>
            {
                var frm = new frmLoginCloudAccounting { OwnedBusinessEntityID = 7, URLAuthorization = url };
                frm.eAuthenticated += (s, a) => { got = (AuthorizationCodeArgs)a; frm.Close(); };
                frm.Show();
                // Pump keeps the message loop running until the handler sets got or 20 seconds
                // pass, and the handler itself closes the form.
                u.Pump(() => got != null, 20);
            });

            Assert.NotNull(got);
            Assert.Equal("AUTH-CODE-1", got.Code);
            Assert.Equal(7, got.OwnedBusinessEntityID);
        }

        [Fact]
        public void Login_TestEnvironment_SignsInAgainstTheQasTenant()
        {
            string requested = null;
            // Only the first request is kept, so the later callback request cannot overwrite the
            // authorize URL under test.
            string url = StartAuthorizeServer(raw => { if (requested == null) requested = raw; });

            Ui.Run(u =>
            {
                var frm = new frmLoginCloudAccounting { CloudAccountingEnvironment = 1, URLAuthorization = url };
                frm.Show();
                u.Pump(() => requested != null, 20);
                frm.Close();
            });

            // Environment 1 must put the QAS tenant into the {0} slot and add that environment's
            // client id to the query.
            Assert.StartsWith("/galmetixqas/authorize?", requested);
            Assert.Contains("client_id=YOUR_QAS_CLIENT_ID", requested);
        }
    }
}
