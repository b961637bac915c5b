/*
 * The XML of one accounting entry that the older FacturasSDKController.Contabilizar.cs (contabilizar) generates
 * after each commit, written from that caller: the entry (accPoliza) and its lines
 * (accPolizaTransaccion), as that caller writes them, in the SAT electronic-accounting entries
 * layout, saved as <PolizaID>.xml under the program's data folder (EnlaceComercialPro_Data/polizas-xml).
 * A missing entry throws; the caller logs it and the entry stays without XML.
 */
using System.Globalization;
using System.Xml.Linq;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.SIFEI;

public static class AccountingXmlEngine
{
    private static readonly XNamespace Plz = "http://www.sat.gob.mx/esquemas/ContabilidadE/1_3/PolizasPeriodo";

    public static async Task<string> GenerateXmlAsync(SqlConnection db, long polizaId)
    {
        var pol = await db.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT PolizaID, Tipo, Num, Fecha, Concepto, Ejercicio, Periodo FROM accPoliza WHERE PolizaID = @pid AND DeletedOn IS NULL",
            new { pid = polizaId })
            ?? throw new InvalidOperationException($"Poliza {polizaId} no existe o esta eliminada.");
        var lineas = await db.QueryAsync<dynamic>(
            "SELECT NumCta, NombreCta, Concepto, Debe, Haber FROM accPolizaTransaccion WHERE PolizaID = @pid ORDER BY PolizaTransaccionID",
            new { pid = polizaId });

        var xml = Construir(pol, lineas);
        var carpeta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EnlaceComercialPro_Data", "polizas-xml");
        Directory.CreateDirectory(carpeta);
        var ruta = Path.Combine(carpeta, polizaId.ToString(CultureInfo.InvariantCulture) + ".xml");
        xml.Save(ruta);
        return ruta;
    }

    internal static XDocument Construir(dynamic pol, IEnumerable<dynamic> lineas)
    {
        static string Importe(object? v) => Convert.ToDecimal(v ?? 0m).ToString("0.00", CultureInfo.InvariantCulture);
        var fecha = (DateTime)pol.Fecha;
        var poliza = new XElement(Plz + "Poliza",
            new XAttribute("NumUnIdenPol", $"{pol.Tipo}-{pol.Num}"),
            new XAttribute("Fecha", fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
            new XAttribute("Concepto", (string?)pol.Concepto ?? ""));
        foreach (var l in lineas)
            poliza.Add(new XElement(Plz + "Transaccion",
                new XAttribute("NumCta", (string?)l.NumCta ?? ""),
                new XAttribute("DesCta", (string?)l.NombreCta ?? ""),
                new XAttribute("Concepto", (string?)l.Concepto ?? ""),
                new XAttribute("Debe", Importe(l.Debe)),
                new XAttribute("Haber", Importe(l.Haber))));
        return new XDocument(new XDeclaration("1.0", "UTF-8", null),
            new XElement(Plz + "Polizas",
                new XAttribute(XNamespace.Xmlns + "PLZ", Plz),
                new XAttribute("Version", "1.3"),
                new XAttribute("Mes", fecha.Month.ToString("00", CultureInfo.InvariantCulture)),
                new XAttribute("Anio", fecha.Year.ToString(CultureInfo.InvariantCulture)),
                poliza));
    }
}
