/*
 * Provides three COM-visible string helpers: turning Base64-wrapped text into a Base64 PNG QR
 * code, re-indenting an XML string, and formatting a date with its offset. The methods are
 * independent of each other and keep no state between calls.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using QRCoder;

namespace WELROFEN.XEngineNETWrapper
{

    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class StringTools : IStringTools
    {
        public string ConvertStringtoQrCode(string stringToConvert)
        {
            // Null or empty input is handed back unchanged instead of producing an image.
            if (string.IsNullOrEmpty(stringToConvert)) return stringToConvert;

            // The input must be Base64; its decoded bytes are read as text in the platform default
            // encoding before being put into the QR symbol.
            var stringdata = Encoding.Default.GetString(Convert.FromBase64String(stringToConvert));

            var qrCode = new QRCodeGenerator().CreateQrCode(stringdata, QRCodeGenerator.ECCLevel.M);
            // GetGraphic(5) draws each QR module as 5 by 5 pixels, and the PNG bytes are returned
            // as Base64.
            return Convert.ToBase64String(new PngByteQRCode(qrCode).GetGraphic(5));
        }

        public string FormatXml(string unformattedXml)
        {
            var xd = new XmlDocument();
            // Namespace processing is off and no resolver is set, so the loader fetches no
            // external DTDs or entities.
            using (var sr = new StringReader(unformattedXml))
            using (var tr = new XmlTextReader(sr) { Namespaces = false, XmlResolver = null })
            {
                xd.Load(tr);
            }

            var sb = new StringBuilder();
            var sw = new StringWriter(sb);
            XmlTextWriter xtw = null;
            try
            {

                xtw = new XmlTextWriter(sw);
                xtw.Formatting = Formatting.Indented;
                xd.WriteTo(xtw);
            }
            finally
            {
                // Closing the writer flushes its output into sb, which is why sb is read only
                // after the finally block.
                xtw?.Close();
            }
            // Turns any &#xA; character references in the written text back into CRLF line breaks.
            return sb.ToString().Replace("&#xA;", "\r\n");
        }
        public string GetDateTimeInUTCFormat(DateTime datetime)
        {
            // The format has a space before the offset, which zzz writes as a sign, hours and
            // minutes.
            return datetime.ToString("yyyy-MM-ddTHH:mm:ss zzz");
        }

    }
}
