/*
 * Renders a report studio result as the HTML the studio's view action answers with. Written from
 * its caller (EstudioController.Vista): "csv" gives the rows as comma-separated text in a <pre>;
 * any other format gives the table page of EstudioVistaHtml.
 */
using System.Net;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Web.Controllers;

public static class ReporteRenderer
{
    public static string RenderAuto(EnlaceStudioReportService.ResultadoReporte r, string? formato)
    {
        if (!string.Equals(formato, "csv", StringComparison.OrdinalIgnoreCase) || r.BloqueadoPorGobernanza || !r.Validado)
            return EstudioVistaHtml.Pagina(r, null);
        static string Celda(object? v)
        {
            var s = v is DateTime d ? d.ToString("yyyy-MM-dd HH:mm:ss") : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture) ?? "";
            return s.IndexOfAny(new[] { ',', '"', '\n', '\r' }) >= 0 ? "\"" + s.Replace("\"", "\"\"") + "\"" : s;
        }
        var lineas = new List<string> { string.Join(",", r.Columns.Select(c => Celda(c.Caption ?? c.FieldName))) };
        foreach (var fila in r.Rows)
            lineas.Add(string.Join(",", r.Columns.Select(c => Celda(fila.TryGetValue(c.FieldName, out var v) ? v : null))));
        return "<pre>" + WebUtility.HtmlEncode(string.Join("\n", lineas)) + "</pre>";
    }
}
