/*
 * Tests CallWebService against an HttpListener on a free loopback port that serves one request.
 * The server echoes the HTTP method, the SOAPAction header and the body, so a single string
 * comparison proves what was sent. A second test calls a port that was freed and left closed, and
 * expects null with a non-empty error instead of an exception.
 */
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class CommunicationToolsTests
    {
        [Fact]
        public async Task CallWebService_PostsSoapBodyAndReturnsTheResponse()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            try
            {
                var served = Task.Run(() =>
                {
                    // The server runs on a pool thread because CallWebService blocks the test
                    // thread until the reply arrives.
                    var context = listener.GetContext();
                    string body;
                    using (var reader = new StreamReader(context.Request.InputStream)) body = reader.ReadToEnd();
                    var reply = Encoding.UTF8.GetBytes($"<r method='{context.Request.HttpMethod}' action='{context.Request.Headers["SOAPAction"]}'>{body}</r>");
                    context.Response.OutputStream.Write(reply, 0, reply.Length);
                    context.Response.Close();
                });

                // A null method must default to POST, as the expected method='POST' shows, and the
                // action must arrive as the SOAPAction header.
                var result = new CommunicationTools().CallWebService($"http://127.0.0.1:{port}/servicio", "<ping/>", "text/xml", "urn:Ping", null, out var error);
                await served;

                Assert.Null(error);
                Assert.Equal("<r method='POST' action='urn:Ping'><ping/></r>", result);
            }
            finally
            {
                listener.Close();
            }
        }

        [Fact]
        public void CallWebService_RefusedConnectionReturnsNullWithError()
        {
            // The probe frees the port and nothing listens on it again, so the connection is
            // refused.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            // Here the method is given explicitly as GET, with no body.
            var result = new CommunicationTools().CallWebService($"http://127.0.0.1:{port}/", null, "text/xml", null, "GET", out var error);

            Assert.Null(result);
            Assert.False(string.IsNullOrEmpty(error));
        }
    }
}
