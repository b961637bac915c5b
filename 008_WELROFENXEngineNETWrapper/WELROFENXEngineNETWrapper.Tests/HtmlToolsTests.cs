/*
 * Tests HtmlTools in two ways. One inlines local images as base64 data URIs. The other converts
 * HTML files to PDF, which PdfPig then opens so the page count and text can be read back.
 * TestFiles supplies a disposable folder for inputs and outputs.
 */
using System;
using System.IO;
using System.Linq;
using UglyToad.PdfPig;
using Xunit;

namespace WELROFEN.XEngineNETWrapper.Tests
{
    public class HtmlToolsTests
    {
        [Fact]
        public void ConvertHtmlImagesToBase64_InlinesLocalImages()
        {
            using (var files = new TestFiles())
            {
                var logo = Path.Combine(files.Folder, "logo.png");
                File.WriteAllBytes(logo, new byte[] { 1, 2, 3 });

                // Only images whose file exists are inlined. The second src points nowhere and
                // must stay as written, and the rest of the markup must be kept character for
                // character.
                var html = new HtmlTools().ConvertHtmlImagesToBase64($"<p><img src=\"{logo}\"/><img src=\"/no/existe.png\"></p>");

                // AQID is the base64 text of the three bytes written, with image/png as the type
                // for logo.png.
                Assert.Equal("<p><img src=\"data:image/png;base64,AQID\"/><img src=\"/no/existe.png\"></p>", html);
            }
        }

        [Fact]
        public void ConvertHtmlToPdf_LongHtmlIsChainedOverPages()
        {
            using (var files = new TestFiles())
            {
                // 120 table rows are more than one page holds, so the output must continue across
                // pages.
                var rows = string.Concat(Enumerable.Range(1, 120).Select(i => $"<tr><td>Partida {i}</td></tr>"));
                var input = files.Write("factura.html", $"<html><body><h1>Factura A-1</h1><table>{rows}</table></body></html>");
                var output = Path.Combine(files.Folder, "factura.pdf");

                Assert.True(new HtmlTools().ConvertHtmlToPdf(input, output, out var error), error);

                using (var pdf = PdfDocument.Open(output))
                {
                    Assert.True(pdf.NumberOfPages > 1);
                    Assert.Contains("Factura A-1", pdf.GetPage(1).Text);
                    // Finding the last row on the last page shows that no rows were cut off at a
                    // page break.
                    Assert.Contains("Partida 120", pdf.GetPage(pdf.NumberOfPages).Text);
                }
            }
        }

        [Fact]
        public void ConvertHtmlToPdf_DrawsSpanishAccentsAndTheEuroSign()
        {
            using (var files = new TestFiles())
            {
                // The accented letters and the euro sign check that non-ASCII text stays readable
                // when extracted from the PDF.
                var input = files.Write("recibo.html", "<html><body><p>Papelería Núñez, 1,234.50 €</p></body></html>");
                var output = Path.Combine(files.Folder, "recibo.pdf");

                Assert.True(new HtmlTools().ConvertHtmlToPdf(input, output, out var error), error);

                using (var pdf = PdfDocument.Open(output))
                    Assert.Contains("Papelería Núñez, 1,234.50 €", pdf.GetPage(1).Text);
            }
        }

        [Fact]
        public void ConvertHtmlToPdf_MissingConverterReportsError()
        {
            // This overload takes the converter's path first. A program that does not exist must
            // give false with a message rather than throw.
            var ok = new HtmlTools().ConvertHtmlToPdf("/no/existe/wkhtmltopdf", "in.html", "out.pdf", out var error);

            Assert.False(ok);
            Assert.False(string.IsNullOrEmpty(error));
        }
    }
}
