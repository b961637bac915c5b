/*
 * Fetches a company's tax and social security compliance opinions, classifies each PDF and files
 * it in a vault tree of company, year and month folders. ObtenerOpinionSatYGuardarAsync gets a
 * base64 PDF from a download bridge over HTTP, and ObtenerOpinionImssYGuardarAsync gets a ready
 * result from OpinionImssServicio. Both go through GuardarEnExpedienteAsync, which writes the
 * file, runs the caller's classifier, records it through ArchivoBoveda and deletes the older
 * versions it reports. Each run then stores its attempt time and a result summary under its own
 * configuration keys and logs an audit entry. Failures go through the fallar helpers and never
 * throw. ValidarDocumentoAsync classifies by text rules, or by the local vision model when the PDF
 * has no usable text.
 */
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Logging;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

/// <summary>
/// Expediente fiscal: documentos que NO son facturas (Opinión SAT, IMSS, constancias) por
/// proveedor y período, clasificados al guardarse para que un PDF mal nombrado no contamine
/// expedientes. Vive dentro de la boveda de documentos, por empresa, año y mes.
/// </summary>
public static partial class ExpedienteFiscalServicio
{
    /// <summary>
    /// TipoDoc válidos: Opinión de Cumplimiento (SAT), Opinión de Cumplimiento (IMSS) y
    /// Constancia de Situación Fiscal.
    /// </summary>
    public static readonly IReadOnlySet<string> TiposDocumento = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
    {
        "opinion-sat", "opinion-imss", "constancia-fiscal",
    };

    /// <summary>
    /// Configuration keys for the SAT run. The attempt key stores a "yyyy-MM-dd HH:mm:ss"
    /// timestamp. The result key stores either "conclusion: dato" cut to 1000 characters or "ERROR
    /// reason".
    /// </summary>
    public const string CfgAuto = "OPINION_SAT_AUTO";
    public const string CfgUltimoIntento = "OPINION_SAT_ULTIMO_INTENTO";
    public const string CfgUltimoResultado = "OPINION_SAT_ULTIMO_RESULTADO";
    // Paralelas a las de OpinionSat*: IMSS es independiente del SAT (OpinionImssServicio) y se
    // programa por separado.
    public const string CfgImssAuto = "OPINION_IMSS_AUTO";
    /// <summary>
    /// Same layout as the SAT keys, but written only by the IMSS path, so each source's last
    /// attempt is recorded separately.
    /// </summary>
    public const string CfgImssUltimoIntento = "OPINION_IMSS_ULTIMO_INTENTO";
    public const string CfgImssUltimoResultado = "OPINION_IMSS_ULTIMO_RESULTADO";

    /// <summary>
    /// Todo el texto del PDF, pagina por pagina.
    /// </summary>
    public static string ExtraerTextoPdf(string ruta)
    {
        // Pages are joined with a form feed after each one, so page boundaries survive in the
        // returned string. Opening an unreadable file throws, and callers must catch that.
        var sb = new StringBuilder();
        using var doc = PdfDocument.Open(ruta);
        foreach (Page pagina in doc.GetPages())
        {
            sb.Append(pagina.Text);
            sb.Append('\f');
        }
        return sb.ToString();
    }

    /// <summary>
    /// Synchronous rule-only classification: a thin pass-through that extracts the PDF text and
    /// hands it to ClasificarTextoSinIA.
    /// </summary>
    public static (string, string?, DateTime?) ClasificarPdfSinIA(string ruta, string tipo, string rfc)
        => ClasificarTextoSinIA(ExtraerTextoPdf(ruta), tipo, rfc);

    /// <summary>Raíz absoluta de la boveda de documentos.</summary>
    public static string RaizBoveda(string rutaDocumentos)
        => Path.GetFullPath(Path.Combine(rutaDocumentos, "contabilidad", "arbol"));

    /// <summary>
    /// Clasifica y deposita el PDF en el expediente: la subruta
    /// {empresa}/{año}/{mes}/{idProvee}-{tipo}-{yyyyMMddHHmmss}.pdf de la boveda. Las versiones
    /// anteriores del mismo documento se eliminan.
    /// </summary>
    /// <param name="validar">Clasificación por tipo; devuelve (conclusión, dato persistible corto o null, vigencia).</param>
    /// <returns>(conclusión, dato persistible).</returns>
    public static async Task<(string Conclusion, string Dato)> GuardarEnExpedienteAsync(
        string connectionString, string rutaDocumentos, string slugEmpresa,
        int idProvee, int anio, int mes, string tipo, byte[] pdf, string usuario,
        Func<string, Task<(string, string?, DateTime?)>> validar,
        Microsoft.Extensions.Logging.ILogger logger)
    {
        string? tempDestino = null;
        bool seGuardo = false;
        try
        {
            // The folder is built as rutaDocumentos/contabilidad/arbol/slug/year/month. Month is
            // not zero-padded, so March is "3". Directory creation happens before any write.
            var dir = Path.Combine(rutaDocumentos, "contabilidad", "arbol", slugEmpresa, anio.ToString(), mes.ToString());
            if (!Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            var tipoLimpio = tipo.Replace("/", "-");
            // The file name carries a second-resolution timestamp, e.g. provider 0 and type
            // "opinion-sat" give "0-opinion-sat-20240305143012.pdf". Any slash in the type is
            // replaced so it cannot add a subfolder.
            var nombre = $"{idProvee}-{tipoLimpio}-{DateTime.Now:yyyyMMddHHmmss}.pdf";
            tempDestino = Path.GetFullPath(Path.Combine(dir, nombre));
            // The PDF is written first because the classifier receives a file path, not the bytes.
            await File.WriteAllBytesAsync(tempDestino, pdf);
            var (conclusion, dato, vigencia) = await validar(tempDestino);
            // The stored dato is capped at 500 characters before it is persisted.
            if (dato != null && dato.Length > 500)
                dato = dato[..500];
            // The vault record is written here. The paths it returns are the older versions to
            // clean up, and only after this call does the new file count as kept.
            var anteriores = await ArchivoBoveda.GuardarAsync(connectionString, idProvee, anio, mes, tipo, tempDestino,
                usuario, conclusion, dato, vigencia);
            seGuardo = true;
            // Sólo se eliminan versiones anteriores que estén dentro de la boveda.
            var raiz = RaizBoveda(rutaDocumentos);
            foreach (var anterior in anteriores)
            {
                try
                {
                    var completa = Path.GetFullPath(anterior);
                    // A path is deleted only when all three checks pass. It must be under the
                    // vault root followed by a separator, so a sibling folder whose name merely
                    // starts with "arbol" is not matched. It must not be the file just written,
                    // and it must still exist.
                    if (completa.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
                        && !string.Equals(completa, tempDestino, StringComparison.OrdinalIgnoreCase)
                        && File.Exists(completa))
                        File.Delete(completa);
                }
                catch (Exception ex)
                {
                    // A failed delete is only logged. The new document is already recorded, so
                    // cleanup problems never fail the save.
                    logger.LogWarning(ex, "No se pudo eliminar la versión anterior del expediente");
                }
            }
            var resultado = conclusion;
            if (conclusion == "SentidoNegativo" && tipo.Equals("constancia-fiscal", StringComparison.OrdinalIgnoreCase))
            {
                // Only a negative constancia is checked for age: it becomes "Vencida" when
                // vigencia plus 30 days is before today. Example: vigencia 40 days ago gives a
                // date 10 days ago, so it is "Vencida". A null vigencia counts as today and never
                // expires here.
                if ((vigencia ?? DateTime.Today).AddDays(30) < DateTime.Today)
                    resultado = "Vencida";
            }
            return (resultado, dato ?? "");
        }
        catch
        {
            // The file is removed only if the vault record was never written. Once recorded, the
            // file stays even if a later step throws, because the record points to it. The
            // exception is always rethrown.
            if (!seGuardo && tempDestino != null)
            {
                try
                {
                    if (File.Exists(tempDestino))
                        File.Delete(tempDestino);
                }
                catch { }
            }
            throw;
        }
    }

    /// <summary>
    /// Obtiene la Opinión de Cumplimiento (32-D, SAT) por medio del puente de descarga y la guarda
    /// en el expediente. Devuelve (ok, conclusión, mensaje).
    /// </summary>
    public static async Task<(bool ok, string conclusion, string msg)> ObtenerOpinionSatYGuardarAsync(
        string connectionString, string rutaDocumentos, string slugEmpresa, HttpClient bridge, string usuario,
        Microsoft.Extensions.Logging.ILogger logger, string? contabDb = null)
    {
        var rfc = await ContabilidadServicio.ObtenerEmpresaFiscalAsync(connectionString);
        var ahora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        // With no company RFC there is nothing to request, so the failure is recorded and the
        // bridge is never called.
        if (rfc == null)
            return await fallarOpinionSatAsync(connectionString, ahora, usuario, "No hay empresa fiscal armada en MpConfigFiscal.");
        string raw;
        try
        {
            // The RFC and the optional accounting database name are escaped into the query string.
            // contabDb is appended only when non-empty.
            var url = "/conciliacion/Expediente/ObtenerOpinionSatYGuardar?rfcEmpresa=" + Uri.EscapeDataString(rfc)
                + (string.IsNullOrEmpty(contabDb) ? "" : "&contabDb=" + Uri.EscapeDataString(contabDb));
            // The body is read whatever the HTTP status is. Success is decided only by the JSON
            // "ok" flag below.
            var response = await bridge.PostAsync(url, new StringContent(""));
            raw = await response.Content.ReadAsStringAsync();
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "Falló obtención automática de opinión SAT");
            return await fallarOpinionSatAsync(connectionString, ahora, usuario, "No se pudo comunicar con el puente de descarga.");
        }
        byte[] respaldo;
        try
        {
            using JsonDocument doc = System.Text.Json.JsonDocument.Parse(raw);
            var root = doc.RootElement;
            // Only a literal JSON true counts as success. A missing flag, a string "true" or any
            // other value is treated as failure.
            bool ok = root.TryGetProperty("ok", out var okNode) && okNode.ValueKind == System.Text.Json.JsonValueKind.True;
            if (!ok)
            {
                var detalle = root.TryGetProperty("detalle", out var dn) && dn.ValueKind == System.Text.Json.JsonValueKind.String
                    ? dn.GetString()! : "Error desconocido al obtener la opinión SAT.";
                return await fallarOpinionSatAsync(connectionString, ahora, usuario, detalle);
            }
            // A missing "pdf" property or bad base64 throws, and the catch below reports that as
            // an invalid bridge response.
            var b64 = root.GetProperty("pdf").GetString();
            respaldo = Convert.FromBase64String(b64 ?? "");
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "Respuesta inválida del puente al obtener la opinión SAT");
            return await fallarOpinionSatAsync(connectionString, ahora, usuario, "La respuesta del puente no es válida.");
        }
        // The payload must be at least five bytes and start with the PDF file signature. Otherwise
        // nothing is written to the vault.
        if (respaldo.Length < 5 || respaldo[0] != 0x25 || respaldo[1] != 0x50 || respaldo[2] != 0x44 || respaldo[3] != 0x46)
        {
            return await fallarOpinionSatAsync(connectionString, ahora, usuario, "El respaldo descargado no es un PDF válido.");
        }
        var hoy = DateTime.Today;
        // Provider id 0 and the current year and month are used. The classifier is rule-only and
        // checks against the company RFC, with no vision fallback on this path.
        string conclusion, dato;
        try
        {
            (conclusion, dato) = await GuardarEnExpedienteAsync(connectionString, rutaDocumentos, slugEmpresa, 0,
                hoy.Year, hoy.Month, "opinion-sat", respaldo, usuario,
                ruta => Task.FromResult(ClasificarPdfSinIA(ruta, "opinion-sat", rfc)), logger);
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "No se pudo guardar la opinión SAT en el expediente");
            return await fallarOpinionSatAsync(connectionString, ahora, usuario, "No se pudo guardar la opinión SAT en el expediente.");
        }
        // Recording the result is best-effort. A logging or configuration failure does not change
        // the successful return value.
        var resumen = conclusion.Trim() + ": " + dato;
        try
        {
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgUltimoIntento, ahora);
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgUltimoResultado,
                resumen.Length > 1000 ? resumen[..1000] : resumen);
            await BitacoraServicio.RegistrarAsync(connectionString, usuario, "OPINION_SAT",
                $"RFC {rfc}, fecha {hoy:yyyy-MM}: {resumen}", null);
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "No se pudo registrar el resultado de la opinión SAT");
        }
        return (true, conclusion, $"Opinión SAT descargada ({hoy:yyyy-MM-dd}): {resumen}");
    }

    /// <summary>
    /// Every step is wrapped so that reporting a failure can never throw. The caller always gets
    /// (false, "", reason), and the reason is stored with an "ERROR " prefix.
    /// </summary>
    private static async Task<(bool, string, string)> fallarOpinionSatAsync(string connectionString, string ahora, string usuario, string motivo)
    {
        try
        {
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgUltimoIntento, ahora);
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgUltimoResultado, $"ERROR {motivo}");
        }
        catch { }
        try
        {
            await BitacoraServicio.RegistrarAsync(connectionString, usuario, "OPINION_SAT", $"ERROR {motivo}", null);
        }
        catch { }
        return (false, "", motivo);
    }

    /// <summary>
    /// Mirror of the SAT failure helper, but it writes the IMSS keys and the "OPINION_IMSS" audit
    /// category.
    /// </summary>
    private static async Task<(bool, string, string)> fallarOpinionImssAsync(string connectionString, string ahora, string usuario, string motivo)
    {
        try
        {
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgImssUltimoIntento, ahora);
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgImssUltimoResultado, $"ERROR {motivo}");
        }
        catch { }
        try
        {
            await BitacoraServicio.RegistrarAsync(connectionString, usuario, "OPINION_IMSS", $"ERROR {motivo}", null);
        }
        catch { }
        return (false, "", motivo);
    }

    /// <summary>
    /// Captures a yyyy-MM-dd date that follows "hasta" at the very end of the text, allowing
    /// trailing dots and whitespace, case-insensitive.
    /// </summary>
    private static readonly Regex RfVigenciaResultado = new(@"hasta\s+(\d{4}-\d{2}-\d{2})[.\s]*$", RegexOptions.IgnoreCase);

    /// <summary>
    /// Obtiene la Opinión de Cumplimiento IMSS y la guarda en el expediente. Devuelve
    /// (ok, conclusión, mensaje).
    /// </summary>
    public static async Task<(bool ok, string conclusion, string msg)> ObtenerOpinionImssYGuardarAsync(
        string connectionString, string rutaDocumentos, string slugEmpresa, string usuario, Microsoft.Extensions.Logging.ILogger logger,
        CancellationToken ct = default)
    {
        var rfc = await ContabilidadServicio.ObtenerEmpresaFiscalAsync(connectionString);
        var ahora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        if (rfc == null)
            return await fallarOpinionImssAsync(connectionString, ahora, usuario, "No hay empresa fiscal armada en MpConfigFiscal.");
        // The IMSS service returns the PDF together with its parsed sense, RFC, worker count and
        // vigencia. A not-ok result or a null opinion is recorded as a failure, with a generic
        // message when none is given.
        var (ok, msg, op) = await OpinionImssServicio.ObtenerOpinionImssAsync(connectionString, logger, ct);
        if (!ok || op == null)
        {
            var motivo = msg ?? "Error desconocido al obtener la opinión IMSS.";
            return await fallarOpinionImssAsync(connectionString, ahora, usuario, motivo);
        }
        var hoy = DateTime.Today;
        // The classifier passed here builds its answer from the service result, not from the
        // file's text rules, apart from the worker-count override.
        var (conclusion, dato) = await GuardarEnExpedienteAsync(connectionString, rutaDocumentos, slugEmpresa, 0,
            hoy.Year, hoy.Month, "opinion-imss", op.Pdf, usuario, r =>
            {
                var sentido = op.Sentido.ToUpperInvariant();
                string error = "";
                // A non-empty document RFC that differs from the company RFC overrides the sense
                // to "RazonRfcSinAlta" and appends the mismatch to dato. An empty RFC skips this
                // check.
                if (op.Rfc.Length > 0 && !op.Rfc.Equals(rfc, StringComparison.OrdinalIgnoreCase))
                {
                    sentido = "RazonRfcSinAlta";
                    error = $", RFC del documento {op.Rfc} != empresa {rfc}.";
                }
                int? trabajadores = op.Trabajadores;
                // El conteo leído del PDF prevalece sobre el del resultado de la consulta.
                try
                {
                    var m = RfVigenciaResultado.Match(ExtraerTextoPdf(r));
                    if (m.Success) trabajadores = int.Parse(m.Groups[1].Value);
                }
                catch { /* best-effort: si el PDF no se puede leer, se queda el dato de la consulta */ }
                // dato takes the form "SENTIDO: x TRABAJADORES: n. VIGENCIA: yyyy-MM-dd." plus any
                // RFC error. The worker part is left out when there is no count, and a missing
                // vigencia shows as today.
                var datoImss = string.Concat(
                    "SENTIDO: ",
                    op.Sentido.Length > 0 ? op.Sentido : "DESCONOCIDO",
                    trabajadores.HasValue ? $" TRABAJADORES: {trabajadores}." : "",
                    $" VIGENCIA: {(op.Vigencia ?? hoy):yyyy-MM-dd}.",
                    error);
                // Vigencia defaults to today, so the stored record always has a date. The expiry
                // rule in GuardarEnExpedienteAsync applies only to constancia-fiscal, so it does
                // not affect this result.
                return Task.FromResult<(string, string?, DateTime?)>((sentido, datoImss, op.Vigencia ?? hoy));
            }, logger);
        var resumen = conclusion.Trim() + ": " + dato;
        try
        {
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgImssUltimoIntento, ahora);
            await ContabilidadServicio.GuardarConfigContabAsync(connectionString, CfgImssUltimoResultado,
                resumen.Length > 1000 ? resumen[..1000] : resumen);
            await BitacoraServicio.RegistrarAsync(connectionString, usuario, "OPINION_IMSS",
                $"RFC {rfc}, fecha {hoy:yyyy-MM}: {resumen}", null);
        }
        catch (Exception ex)
        {
            logger.LogWarning(ex, "No se pudo registrar el resultado de la opinión IMSS");
        }
        return (true, conclusion, $"Opinión IMSS descargada ({hoy:yyyy-MM-dd}): {resumen}");
    }

    /// <summary>
    /// Lectura de un PDF sin texto (imagen) con la IA de visión local. Devuelve null si la IA
    /// no está configurada o no fue concluyente.
    /// </summary>
    private static async Task<(string Conclusion, string Dato)?> IntentarSatVision(
        string rutaPdf, Microsoft.Extensions.Configuration.IConfiguration config,
        EnlaceComercialPro.Services.IAIService ai, Microsoft.Extensions.Logging.ILogger logger)
    {
        try
        {
            // Vision is tried only when the provider setting is "ollama", a vision model is named
            // and an AI service is present. Any other setup returns null right away.
            if (!(config["IA:VisionProvider"] ?? "none").Equals("ollama", StringComparison.OrdinalIgnoreCase)) return null;
            if (string.IsNullOrWhiteSpace((config["IA:VisionModel"] ?? "").Trim())) return null;
            if (ai == null) return null;
            // The whole PDF is sent as bytes with the "application/pdf" MIME type.
            var bytes = await File.ReadAllBytesAsync(rutaPdf);
            var prompt = "Identifica el campo 'SENTIDO POSITIVO' o 'SENTIDO NEGATIVO' en este texto. Responde con de la palabra que encuentres (POSITIVO o NEGATIVO), o con 'INDETERMINADO' si no está claro. No agregues nada más. / Identifica el campo 'SITUACIÓN FISCAL POSITIVA' o 'SITUACIÓN FISCAL NEGATIVA' en este texto. Responde con de la palabra que encuentres (POSITIVO o NEGATIVO), o con 'INDETERMINADO' si no está claro. No agregues nada más.";
            var resp = await ai.GetVisionCompletionAsync(prompt, bytes, "application/pdf", null);
            // A blank reply, or one that begins with "[IA", is treated as inconclusive.
            if (string.IsNullOrWhiteSpace(resp) || resp.StartsWith("[IA", StringComparison.OrdinalIgnoreCase)) return null;
            var u = resp.ToUpperInvariant();
            // Checks run in this order, so a reply containing both words counts as positive. An
            // indeterminate reply maps to "RazonRfcSinAlta", and anything else returns null.
            if (u.Contains("POSITIVO")) return ("SentidoPositivo", "Opinión positiva (leído con IA de visión).");
            if (u.Contains("NEGATIVO")) return ("SentidoNegativo", "Opinión negativa (leído con IA de visión).");
            if (u.Contains("INDETERMINADO")) return ("RazonRfcSinAlta", "Opinión indeterminada (leído con IA de visión).");
            return null;
        }
        catch (Exception ex)
        {
            // Any exception, from reading the file or from the AI call, is logged and turned into
            // null, so the caller falls back to its own defaults.
            logger.LogWarning(ex, "IntentarSatVision falló, se continúa con el flujo normal de reglas");
            return null;
        }
    }

    /// <summary>
    /// Valida un documento del expediente: si el PDF tiene texto se clasifica por reglas; si no
    /// (imagen), se intenta leer con la IA de visión local.
    /// </summary>
    public static async Task<(string Conclusion, string? Dato, DateTime? Vigencia)> ValidarDocumentoAsync(
        string rutaPdf, string tipo, string rfcEsperado, Microsoft.Extensions.Configuration.IConfiguration config,
        EnlaceComercialPro.Services.IAIService ai, Microsoft.Extensions.Logging.ILogger logger)
    {
        string textoPdf = "";
        // If extraction fails, the text stays empty and the document is handled as an image.
        try { textoPdf = ExtraerTextoPdf(rutaPdf); }
        catch (Exception ex) { logger.LogWarning(ex, "extracción de texto PDF {Ruta}", rutaPdf); }
        // Text of at least 70 characters after trimming goes to the rule classifier. Shorter text
        // counts as a scanned image.
        if (textoPdf.Replace("\\w", "").Replace("\\x0C", "").Trim().Length >= 70)
            return ClasificarTextoSinIA(textoPdf, tipo, rfcEsperado);

        // PDF sin texto (imagen): se manda a la IA de visión local.
        var v = await IntentarSatVision(rutaPdf, config, ai, logger);
        if (v != null)
        {
            // For a constancia, a negative vision reading is reported as "RazonRfcSinAlta" with a
            // note that the file is an SAT opinion. Vision results never carry a vigencia.
            if (tipo.Equals("constancia-fiscal", StringComparison.OrdinalIgnoreCase) && v.Value.Conclusion == "SentidoNegativo")
                return ("RazonRfcSinAlta", "Opinión SAT, no constancia de situación fiscal.", null);
            return (v.Value.Conclusion, v.Value.Dato, null);
        }
        // Used when vision is unavailable or inconclusive. A constancia gets "RazonRfcSinAlta" and
        // any other type gets "SentidoNegativo", each with a read-error note.
        if (tipo.Equals("constancia-fiscal", StringComparison.OrdinalIgnoreCase))
            return ("RazonRfcSinAlta", "Error al leer constancia", null);
        return ("SentidoNegativo", "Error al leer opinión", null);
    }
}
