/*
 * Produces one complete, self-contained HTML document, as a string, for a printable record of a
 * worker's unjustified absences. Html first normalizes the absence dates to distinct, sorted
 * calendar days and rejects an empty list. It then appends the pieces in print order: the styled
 * header, an opening paragraph with handwritten blanks, the numbered table of days, the totals, an
 * optional 30-day notice, the statement lines and the signature and footer. Every caller-supplied
 * text passes through Esc, and every blank comes from Blanco.
 */
using System.Globalization;
using System.Net;
using System.Text;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Acta administrativa por faltas injustificadas de un colaborador, en HTML para imprimir
/// (Art. 47 y Art. 53 de la Ley Federal del Trabajo).
/// </summary>
public static class ActaFaltasFormato
{
    /// <summary>
    /// Datos del acta. Las fechas de <c>Faltas</c> se cuentan por día, sin repetir.
    /// </summary>
    public sealed record Datos(
        string Empresa,
        string Nombre,
        string Puesto,
        string Centro,
        string NumeroEmpleado,
        IReadOnlyList<DateTime> Faltas,
        DateTime Generada);

    // Locale fijo para los nombres de los días, nunca CurrentCulture.
    private static readonly CultureInfo es = new("es-MX");

    public static string Generar(Datos d) => Html(d);

    public static string Html(Datos d)
    {
        // Time of day is dropped before removing duplicates, so 03/02/2025 08:00 and 03/02/2025
        // 17:30 count as one absence. The later code relies on this list being sorted: dias[0] is
        // the earliest day and dias[^1] the latest.
        var dias = d.Faltas.Select(x => x.Date).Distinct().OrderBy(x => x).ToList();
        // Throwing here means an empty list never yields a record with zero absences or a period
        // with no end points.
        if (dias.Count == 0)
            throw new ArgumentException("El acta requiere al menos una falta.", nameof(d));

        // 4 o más faltas dentro de un periodo de 30 días.
        var mediano = Enumerable.Range(0, Math.Max(0, dias.Count - 3)).Any(i => (dias[i + 3] - dias[i]).TotalDays < 30);

        // The CSS and fixed banners are a raw literal. Only the company name is inserted into the
        // header, and it is HTML-encoded first.
        var sb = new StringBuilder("""
                <!doctype html>
                <html lang="es-MX"><head><meta charset="utf-8">
                <title>Acta Administrativa por Faltas</title>
                <style>
                  @page { size: letter; margin: 26mm 22mm 24mm; }
                  * { box-sizing: border-box; }
                  body { font-family: 'Segoe UI', Arial, Helvetica, sans-serif; color: #1a1a1a; font-size: 11.5px; line-height: 1.55; margin: 0; }
                  .marca { position: fixed; top: -15pt; left: 0; right: 0; text-align: center; font-size: 11px; color: #444; }
                  .pie { position: fixed; bottom: -12pt; left: 0; right: 0; text-align: center; font-size: 9.5px; color: #666; }
                  header { text-align: center; margin-bottom: 14px; }
                  header .empresa { font-size: 13px; font-weight: 700; letter-spacing: .3px; }
                  header .razon { font-size: 10.5px; color: #333; }
                  header h1 { font-size: 14px; margin: 10px 0 14px; text-transform: uppercase; letter-spacing: .8px; }
                  p { text-align: justify; margin: 0 0 10px; }
                  table { width: 100%; border-collapse: collapse; margin: 6px 0 14px; font-size: 11px; }
                  th { text-align: left; font-size: 10.5px; background: #eef0f2; color: #111827;
                    padding: 6px 9px; border-bottom: 1px solid #1a1a1a; -webkit-print-color-adjust: exact; print-color-adjust: exact; }
                  td { padding: 5px 9px; border-bottom: 1px solid #e2e5e9; }
                  .center { text-align: center; }
                  .mono { font-family: Consolas, 'Courier New', monospace; font-size: 10.5px; }
                  .firmas { display: flex; gap: 34px; margin-top: 46px; }
                  .firmas div { flex: 1; text-align: center; }
                  .firmas .linea { border-top: 1px solid #1a1a1a; padding-top: 5px; font-size: 10.5px; font-weight: 600; }
                  .firmas .det { font-size: 9.5px; color: #444; margin-top: 2px; }
                  footer { margin-top: 16px; font-size: 9.5px; color: #666; text-align: center; }
                </style></head>
                <body>
                <div class="marca">ACTA ADMINISTRATIVA POR FALTAS · CONFIDENCIAL</div>
                <div class="pie">Acta Administrativa por Faltas · Art. 47 y Art. 53 LFT</div>
                """)
            .Append("<header>")
            .Append("<div class=\"empresa\">").Append(Esc(d.Empresa)).Append("</div>")
            .Append("<h1>Constancia de Faltas</h1>")
            .Append("</header>");
        // Blank, null or whitespace-only Centro, NumeroEmpleado and Puesto leave out their whole
        // clause, comma included. Nombre and Empresa are always printed, encoded by Esc, so null
        // prints as an empty string.
        sb.Append("<p>En la ciudad de ").Append(Blanco(45)).Append(", siendo las ").Append(Blanco(18))
            .Append(" horas del día ").Append(Blanco(40)).Append(", en las instalaciones de <strong>").Append(Esc(d.Empresa)).Append("</strong>")
            .Append(string.IsNullOrWhiteSpace(d.Centro) ? "" : $", centro de trabajo <strong>{Esc(d.Centro)}</strong>")
            .Append(", ante ").Append(Blanco(60))
            .Append(", en representación de la empresa, y con motivo de la verificación de la asistencia del colaborador <strong>")
            .Append(Esc(d.Nombre)).Append("</strong>")
            .Append(string.IsNullOrWhiteSpace(d.NumeroEmpleado) ? "" : $", número de colaborador <span class=\"mono\">{Esc(d.NumeroEmpleado)}</span>")
            .Append(string.IsNullOrWhiteSpace(d.Puesto) ? "" : $", con puesto de {Esc(d.Puesto)}")
            .Append(", en presencia de los testigos ").Append(Blanco(50)).Append(" y ").Append(Blanco(50))
            .Append(", se hace constar que acumula el número de faltas injustificadas que se detalla:</p>");
        sb.Append("<table>")
            .Append("<tr><th style=\"width:10%\">#</th><th style=\"width:24%\">Fecha</th><th>Día</th></tr>");
        // Lists one row per distinct day, in ascending date order.
        for (int i = 0; i < dias.Count; i++)
        {
            // Rows are numbered from 1, so the last number equals the total stated below the
            // table.
            sb.Append("<tr><td>").Append(i + 1).Append("</td>");
            // The day, month and year come from the DateTime with the fixed dd/MM/yyyy pattern.
            sb.Append("<td>").Append(dias[i].ToString("dd/MM/yyyy")).Append("</td>");
            // The weekday name always comes from the es-MX culture, whatever the server's current
            // culture is, and is then title-cased, so "miércoles" becomes "Miércoles".
            sb.Append("<td>").Append(es.TextInfo.ToTitleCase(dias[i].ToString("dddd", es))).Append("</td></tr>");
        }
        sb.Append("</table>")
          .Append("<p>En total se registran <strong>").Append(dias.Count).Append(dias.Count == 1 ? " falta" : " faltas").Append("</strong>");
        // Gives the period only for two or more days, since with one day the first and last dates
        // would be the same.
        if (dias.Count > 1)
            sb.Append($" durante el periodo del {dias[0]:dd/MM/yyyy} al {dias[^1]:dd/MM/yyyy}");
        sb.Append(".</p>");

        // The notice depends on some four consecutive days spanning under 30 days. For
        // example, days 1, 8, 15 and 29 of a month span 28 days and show it. Four days running
        // from day 1 to day 31 span 30 days and do not.
        if (mediano)
        {
            sb.Append("<p>Dichas faltas se encuentran agrupadas dentro de un mismo periodo de 30 días, por lo que procede ")
              .Append("notificar al colaborador el acta administrativa correspondiente, conforme al artículo 47 y ")
              .Append("demás aplicables de la Ley Federal del Trabajo.</p>");
        }

        sb.Append("<p><strong>Manifestación del colaborador:</strong></p>");
        // Five empty ruled lines, each 24px high, are left for the worker to write a statement by
        // hand.
        for (int i = 0; i < 5; i++)
            sb.Append("<div style=\"border-bottom:1px solid #999;height:24px\"></div>");
        sb.Append("<p style=\"margin-top:12px\"><strong>Observaciones:</strong></p>");
        // Two more ruled lines are left for handwritten observations.
        for (int i = 0; i < 2; i++)
            sb.Append("<div style=\"border-bottom:1px solid #999;height:24px\"></div>");
        sb.Append("<p style=\"margin-top:12px\">No habiendo más que hacer constar, se cierra la presente acta siendo las ")
          .Append(Blanco(18)).Append(" horas del mismo día.</p>");

        // There is one signature column, and the worker's encoded name is printed above the line.
        sb.Append("<div class=\"firmas\">")
          .Append("<div>")
          .Append("<div class=\"linea\">").Append(Esc(d.Nombre)).Append("</div>")
          .Append("<div class=\"det\">Nombre y firma del colaborador</div>")
          .Append("</div>")
          .Append("</div>");

        // The timestamp comes from Generada as passed in, not from the clock, so the same input
        // always gives the same HTML.
        sb.Append($"<footer>Documento generado el {d.Generada:dd/MM/yyyy HH:mm} · ")
          .Append("Acta Administrativa por Faltas · Art. 47 y Art. 53 Ley Federal del Trabajo · Uso confidencial</footer>")
          .Append("</body></html>");

        return sb.ToString();
    }

    /// <summary>
    /// A null value becomes an empty string before encoding, so optional fields never throw here
    /// and characters such as &lt; and &amp; cannot change the markup.
    /// </summary>
    internal static string Esc(string? x) => WebUtility.HtmlEncode(x ?? "");

    /// <summary>Espacio en blanco subrayado, de <paramref name="mm"/> milímetros, para llenar a mano.</summary>
    internal static string Blanco(int mm) =>
        $"<span style=\"display:inline-block;width:{mm}mm;border-bottom:1px solid #1a1a1a\">&nbsp;</span>";
}
