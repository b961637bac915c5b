/*
 * Exercises StringTools through three xUnit facts: QR generation from Base64 text, XML
 * indentation, and date formatting with the machine's UTC offset.
 */
using System;
using System.Text;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class StringToolsTests
    {
        private readonly StringTools _tools = new StringTools();

        [Fact]
        public void ConvertStringtoQrCode_ReturnsBase64Png()
        {
            // The QR method receives its text Base64-encoded, so the URL is encoded before the
            // call.
            var input = Convert.ToBase64String(Encoding.Default.GetBytes("https://verificacfdi.example/?id=1&re=AAA010101AAA"));

            var png = Convert.FromBase64String(_tools.ConvertStringtoQrCode(input));

            // The first four bytes are the PNG signature, so the decoded result must be a PNG
            // image.
            Assert.Equal(new byte[] { 0x89, 0x50, 0x4E, 0x47 }, new[] { png[0], png[1], png[2], png[3] });
        }

        [Fact]
        public void FormatXml_IndentsValidXml()
        {
            // Newlines are normalized to CRLF so the expectation holds on any platform; single
            // quotes come back as double quotes and the empty element self-closes with a space
            // before the slash.
            Assert.Equal("<a>\r\n  <b x=\"1\" />\r\n</a>", _tools.FormatXml("<a><b x='1'/></a>").Replace(Environment.NewLine, "\r\n"));
        }

        [Fact]
        public void GetDateTimeInUTCFormat_AppendsTheLocalOffset()
        {
            var date = new DateTime(2024, 5, 31, 13, 4, 5);

            // The expected text has no fractional seconds and a space before the offset, which
            // "zzz" renders from the local time zone, e.g. "-06:00".
            Assert.Equal("2024-05-31T13:04:05 " + date.ToString("zzz"), _tools.GetDateTimeInUTCFormat(date));
        }
    }
}
