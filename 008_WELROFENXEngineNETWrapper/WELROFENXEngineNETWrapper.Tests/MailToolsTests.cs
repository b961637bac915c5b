/*
 * Tests MailTools.SendMail against a minimal SMTP server on a free loopback port. ListenOnce
 * answers a single session with fixed replies and logs every line the client sends, the message
 * data included, so the assertions can search that transcript for recipients, subject and
 * attachment. The listener is started before SendMail, so the client's connection waits in the
 * queue until AcceptTcpClient takes it.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class MailToolsTests
    {
        /// <summary>
        /// Answers one SMTP session on 127.0.0.1 and returns what the client sent.
        /// </summary>
        private static Task<string> ListenOnce(TcpListener listener)
        {
            return Task.Run(() =>
            {
                var log = new StringBuilder();
                using (var client = listener.AcceptTcpClient())
                using (var stream = client.GetStream())
                using (var reader = new StreamReader(stream, Encoding.ASCII))
                using (var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true })
                {
                    // The 10-second read timeout stops a client that goes silent from hanging the
                    // test.
                    client.ReceiveTimeout = 10000;
                    // The greeting goes out first, since an SMTP client waits for 220 before it
                    // sends EHLO.
                    writer.WriteLine("220 localhost ESMTP");
                    string line;
                    var authLines = 0;
                    while ((line = reader.ReadLine()) != null)
                    {
                        log.AppendLine(line);
                        var command = line.ToUpperInvariant();
                        // After AUTH LOGIN the next two lines are the credentials. The first gets
                        // another 334 prompt and the second gets 235, which brings authLines back
                        // to 0.
                        if (authLines > 0) writer.WriteLine(--authLines > 0 ? "334 UGFzc3dvcmQ6" : "235 ok");
                        else if (command.StartsWith("EHLO")) { writer.WriteLine("250-localhost"); writer.WriteLine("250 AUTH LOGIN"); }
                        else if (command == "AUTH LOGIN") { authLines = 2; writer.WriteLine("334 VXNlcm5hbWU6"); }
                        else if (command == "DATA")
                        {
                            writer.WriteLine("354 go ahead");
                            while ((line = reader.ReadLine()) != null && line != ".") log.AppendLine(line);
                            writer.WriteLine("250 queued");
                        }
                        else if (command == "QUIT") { writer.WriteLine("221 bye"); break; }
                        else writer.WriteLine("250 ok");
                    }
                }
                return log.ToString();
            });
        }

        [Fact]
        public async Task SendMail_DeliversMessageWithAttachments()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                var port = ((IPEndPoint)listener.LocalEndpoint).Port;
                var session = ListenOnce(listener);
                // The attachment content is passed as base64, and the test expects that same
                // base64 text in the transcript.
                var content = Convert.ToBase64String(Encoding.UTF8.GetBytes("<Comprobante/>"));
                var attachments = "[{\"FileName\":\"factura.xml\",\"Content\":\"" + content + "\"}]";

                // The trailing semicolon in the first recipient list must not produce an empty
                // recipient. The second list's address must also get its own RCPT TO, and a null
                // third list is accepted.
                var sent = new MailTools().SendMail("127.0.0.1", port, false, "cliente@example.com;", "copia@example.com", null,
                    "ventas@example.com", "Factura A-1", "<p>Adjuntamos su factura</p>", "usuario", "secreto", attachments, out var error);

                Assert.True(sent, error);
                var transcript = await session;
                Assert.Contains("RCPT TO:<cliente@example.com>", transcript);
                Assert.Contains("RCPT TO:<copia@example.com>", transcript);
                Assert.Contains("Subject: Factura A-1", transcript);
                Assert.Contains("factura.xml", transcript);
                Assert.Contains(content, transcript);
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void SendMail_InvalidRecipientFailsWithMessage()
        {
            // Whether the bad address or the closed port 1 stops the send, SendMail must return
            // false with a message rather than throw.
            var sent = new MailTools().SendMail("127.0.0.1", 1, false, "no es correo", null, null,
                "ventas@example.com", "s", "m", "u", "p", null, out var error);

            Assert.False(sent);
            Assert.False(string.IsNullOrEmpty(error));
        }
    }
}
