/*
 * Runs each COM-visible tool once from a console. It creates the tool by type name, calls a
 * representative method and prints the result. The generated files go into one temp folder, which
 * is then zipped. The archive sits outside that folder, so it is not packed into itself.
 */
using System;
using System.IO;
using WELROFEN.XEngineNETWrapper;

// Does the desktop product's part: it creates each tool by its ProgId (the class's full name, as
// CreateObject would) and calls it through its COM interface. Optional argument: a .cer file.
class Program
{
    /// <summary>
    /// Looks up the ProgId as a type name in the library assembly, throwing if it is absent, and
    /// casts the new instance to the requested interface.
    /// </summary>
    static T Create<T>(string progId) => (T)Activator.CreateInstance(typeof(IXmlTools).Assembly.GetType(progId, true));

    static void Main(string[] args)
    {
        var folder = Path.Combine(Path.GetTempPath(), "welrofen-example");
        Directory.CreateDirectory(folder);

        var strings = Create<IStringTools>("WELROFEN.XEngineNETWrapper.StringTools");
        Console.WriteLine(strings.FormatXml("<Comprobante Version='4.0'><Emisor Rfc='EKU9003173C9'/></Comprobante>"));
        Console.WriteLine("Fecha: " + strings.GetDateTimeInUTCFormat(DateTime.Now));

        var office = Create<IOfficeTools>("WELROFEN.XEngineNETWrapper.OfficeTools");
        var xlsx = Path.Combine(folder, "reporte.xlsx");
        // The workbook definition is XML: one worksheet with a single bold cell at row 1, column
        // 1.
        office.CreateWorkbook("<Workbook><Worksheet><Ranges/><Cells><Cell Row='1' Column='1' Value='Ventas' Bold='true'/></Cells></Worksheet></Workbook>", xlsx);

        var html = Create<IHtmlTools>("WELROFEN.XEngineNETWrapper.HtmlTools");
        var page = Path.Combine(folder, "factura.html");
        File.WriteAllText(page, "<html><body><h1>Factura A-1</h1><p>Total: 116.00</p></body></html>");
        var pdf = Path.Combine(folder, "factura.pdf");
        // Uses the overload without a converter location; on failure, the out message is printed
        // instead of the path.
        Console.WriteLine(html.ConvertHtmlToPdf(page, pdf, out var pdfError) ? "PDF: " + pdf : "PDF: " + pdfError);

        var zip = Create<IZipTools>("WELROFEN.XEngineNETWrapper.ZipTools");
        var archive = Path.Combine(Path.GetTempPath(), "welrofen-example.zip");
        zip.CompressFiles(archive, folder);
        Console.WriteLine($"Zip: {archive} ({zip.GetNumberOfFiles(archive)} archivos, pdf: {zip.HasValidFileCompressed(archive, ".pdf")})");

        // StringConnections is constructed directly rather than by ProgId, and its Create result
        // for four arguments, the last two empty, is printed.
        Console.WriteLine(new WELROFEN.XEngineNETWrapper.Tools.StringConnections().Create(@".\COMPAC", "adEmpresa", "", ""));
        // For these tools only creation is tried, and the line prints each object's ToString.
        foreach (var name in new[] { "XmlTools", "MailTools", "CommunicationTools", "BritevexTools", "SmoTools", "WindowsServiceTools" })
            Console.WriteLine("Creado: " + Create<object>("WELROFEN.XEngineNETWrapper." + name));

        // Certificate details are read only when a .cer path is given as the first argument;
        // ErrorMessage is printed next to them.
        if (args.Length > 0)
        {
            var certificate = Create<ISecurityTools>("WELROFEN.XEngineNETWrapper.SecurityTools").CertificateInformation(args[0]);
            Console.WriteLine($"Certificado: {certificate.Rfc} {certificate.SerialNumber} {certificate.NotAfter:d} {certificate.ErrorMessage}");
        }
    }
}
