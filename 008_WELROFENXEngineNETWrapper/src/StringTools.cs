using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using Gma.QrCodeNet.Encoding;
using Gma.QrCodeNet.Encoding.Windows.Render;

namespace WELROFEN.XEngineNETWrapper
{
    [ComVisible(true)]
    public interface IStringTools
    {
        string ConvertStringtoQrCode(string stringToConvert);
        string FormatXml(string unformattedXml);
        string GetDateTimeInUTCFormat(DateTime datetime);
    }

    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class StringTools : IStringTools
    {
        /// <summary>
        /// Input must be Base64; its bytes are read as system ANSI text. Returns a Base64 PNG, and
        /// null or empty input comes back unchanged.
        /// </summary>
        public string ConvertStringtoQrCode(string stringToConvert)
        {
            if (string.IsNullOrEmpty(stringToConvert)) return stringToConvert;

            var sQrCode = string.Empty;

            var stringdata = Encoding.Default.GetString(Convert.FromBase64String(stringToConvert));

            var qrEncoder = new QrEncoder(ErrorCorrectionLevel.M);
            var qrCode = qrEncoder.Encode(stringdata);
            var graphRenderer = new GraphicsRenderer(new FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White);
            using (var ms = new MemoryStream())
            {
                graphRenderer.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Png, ms);
                sQrCode = Convert.ToBase64String(ms.ToArray());
            }

            return sQrCode;
        }

        /// <summary>
        /// Namespaces off lets undeclared prefixes load; the null resolver stops external resources
        /// being fetched.
        /// </summary>
        public string FormatXml(string unformattedXml)
        {
            var xd = new XmlDocument();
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
                xtw?.Close();
            }
            // Turns any &#xA; character references in the written text back into CRLF line breaks.
            var result = sb.ToString().Replace("&#xA;", "\r\n");
            return result;
        }
        /// <summary>
        /// The time is not converted to UTC; zzz appends the local machine offset, such as -06:00,
        /// after a space.
        /// </summary>
        public string GetDateTimeInUTCFormat(DateTime datetime)
        {
            return datetime.ToString("yyyy-MM-ddTHH:mm:ss zzz");
        }

    }
}
