/*
 * Builds one HTML fragment for a report result. A governance block shows its message in red. A
 * message on an unvalidated or empty result shows alone. Otherwise the rows render as a table. A
 * header line adds the report name, the next run and the row count with duration.
 */
using System.Net;
using System.Text;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// Página HTML del reporte del Estudio. El texto libre se escapa con Sr().
public static class EstudioVistaHtml
{
    public const string NoSeGenero = "<p style='color:#b91c1c'>No se pudo generar el reporte. Intenta de nuevo o contacta al administrador.</p>";

    private static string Sr(string? s) => WebUtility.HtmlEncode(s ?? "");

    public static string Pagina(EnlaceStudioReportService.ResultadoReporte r, string? desde)
    {
        var body = new StringBuilder();
        // The branch order matters: a governance block wins even if rows exist, and a message
        // hides the table only when the result is unvalidated or empty.
        if (r.BloqueadoPorGobernanza)
        {
            body.Append($"<p style='color:#b91c1c'>{Sr(r.Mensaje ?? "")}</p>");
        }
        else if (r.Mensaje != null && (!r.Validado || r.Rows.Count == 0))
        {
            body.Append($"<p>{Sr(r.Mensaje)}</p>");
        }
        else
        {
            body.Append("<table style='border-collapse:collapse;font-family:inherit;font-size:11px'><tr>");
            foreach (var col in r.Columns)
            {
                // Headers fall back to the field name when a column has no caption.
                body.Append($"<th style='border:1px solid #cbd5e1;padding:2px 6px;background:#f1f5f9'>{Sr(col.Caption ?? col.FieldName)}</th>");
            }
            body.Append("</tr>");
            foreach (var fila in r.Rows)
            {
                // A row whose "rn" value starts with "t" is highlighted in bold, and a missing or
                // null "rn" gives a plain row.
                var estilo = (fila.TryGetValue("rn", out var rn) ? rn?.ToString() : "") ?? "";
                body.Append(estilo.StartsWith("t") ? "<tr style='background:#bfdbfe;font-weight:700'>" : "<tr>");
                foreach (var col in r.Columns)
                {
                    // A field missing from the row renders as an empty cell.
                    fila.TryGetValue(col.FieldName, out var v);
                    var txt = v is DateTime dt ? dt.ToString("dd/MM/yyyy HH:mm") : (v?.ToString() ?? "");
                    body.Append($"<td style='border:1px solid #cbd5e1;padding:2px 6px'>{Sr(txt)}</td>");
                }
                body.Append("</tr>");
            }
            body.Append("</table>");
        }

        // A truncated result appends "+" to the count, as in "500 fila(s)+ · 120 ms".
        string contador = $"<span>{r.RowCount} fila(s){(r.Truncated ? "+" : "")} · {r.DurationMs} ms</span>";
        // A null or empty desde shows "sin programación".
        string nextLine = "<strong>Próxima ejecución:</strong> " + Sr(string.IsNullOrEmpty(desde) ? "sin programación" : desde) + " · ";
        return $"<div style='font-family:inherit'><h4 style='margin:0 0 0.5rem 0;color:#1e293b'>{Sr(r.Nombre)}</h4><div style='color:#64748b;font-size:0.7rem;margin-bottom:0.5rem'><strong>Reporte:</strong> {Sr(r.Nombre)} · {nextLine}{contador}</div>{body}</div>";
    }
}
