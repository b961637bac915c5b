/*
 * Sends internet/antispam access actions to the default bridge and can query that bridge's status.
 * EjecutarAsync normalizes and validates the request into a JSON body, then POSTs it and returns
 * the reply text unchanged. It also parses the HTML `<pre>` block in the reply into a success flag
 * and a last line, and writes both to the audit log. Audit and status failures are logged and
 * never surface as errors to the caller.
 */
using System.Net.Http.Headers;
using System.Text.Json;
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Cliente del puente de acceso a internet (acceso-internet-antispam.php).
/// Envía la petición como JSON y registra cada acción en el log de auditoría.
/// </summary>
public class AccesoInternetServicio(
    BridgeHttpClientFactory bridges,
    IConfiguration cfg,
    ILogger<AccesoInternetServicio> log)
{
    private readonly BridgeHttpClientFactory _bridges = bridges;
    private readonly IConfiguration _cfg = cfg;
    private readonly ILogger<AccesoInternetServicio> _log = log;

    /// <summary>
    /// Returns the GET reply body whatever its status code; any exception is logged at debug level
    /// and yields null, so null means the bridge could not be reached.
    /// </summary>
    public async Task<string?> EstadoAsync()
    {
        try
        {
            using var http = _bridges.CreateForDefaultBridge(TimeSpan.FromSeconds(5));
            var r = await http.GetAsync("");
            return await r.Content.ReadAsStringAsync();
        }
        catch (Exception ex) { _log.LogDebug(ex, "LOCALSTATUS antispam no disponible"); return null; }
    }

    /// <summary>
    /// Lanza la acción ALLOW/DENY/BATCH y devuelve la respuesta cruda del puente,
    /// registrando la acción en el log de auditoría. El detalle del log se limita
    /// a 255 caracteres.
    /// </summary>
    public async Task<(string? respuesta, string? error)> EjecutarAsync(PeticionAccesoInternet p, string usuario, string? ip)
    {
        // A null request gives an empty action, which the builder then rejects; upper-casing lets
        // "allow" match "ALLOW".
        var accion = (p?.Accion ?? string.Empty).ToUpperInvariant();
        var (parametros, validaError) = ConstruirParametrosParaPuente(
            accion, p?.Sub, p?.LicenseKey, p?.ReemplazarConector ?? false, _cfg["BridgeAcceso:Clave"] ?? string.Empty);
        // On a validation error, no HTTP call is made and nothing is audited.
        if (parametros == null)
            return (null, validaError);

        try
        {
            // Actions get a 60-second timeout, against 5 seconds for the status check.
            using var http = _bridges.CreateForDefaultBridge(TimeSpan.FromSeconds(60));
            var content = new StringContent(parametros.ToJsonString(), System.Text.Encoding.UTF8, "application/json");
            var r = await http.PostAsync("", content);
            var txt = await r.Content.ReadAsStringAsync();

            // The reply is parsed only to build the audit detail; the caller still receives the
            // raw text.
            var (exito, detalleCorto) = ExtraerResultado(txt);
            await RegistrarAuditAsync(usuario, ip, accion, BuildDetalle(accion, exito, ContarSubs(parametros["proc_sub"]), detalleCorto));

            return (txt, null);
        }
        catch (Exception ex)
        {
            // Connection errors and timeouts end here, before any audit entry is written.
            _log.LogError(ex, "AccesoInternet.{Accion} falló", accion);
            return (null, "Error de conexión con el bridge del CPanel.");
        }
    }

    /// <summary>Construye el JSON que recibe `acceso-internet-antispam.php` (POST con cuerpo JSON, no formulario).</summary>
    private static (JsonObject? parametros, string? error) ConstruirParametrosParaPuente(
        string accion, string? sub, string? licenseKey, bool reemplazarConector, string clave)
    {
        // Only these three actions pass; anything else, including an empty string, is rejected.
        var proc = accion switch
        {
            "ALLOW" => "ALLOW",
            "DENY"  => "DENY",
            "BATCH" => "BATCH",
            _       => null
        };
        if (proc == null)
            return (null, $"Acción no soportada: {accion}.");

        // A missing license key defaults to "CHALLENGING", and every key is sent upper-cased.
        var lic = (licenseKey ?? "CHALLENGING").ToUpperInvariant();
        // BATCH may omit the subdomain; ALLOW and DENY need a non-blank one.
        if (string.IsNullOrWhiteSpace(sub) && proc != "BATCH")
            return (null, "Debes indicar un subdominio (sXXXXXXXX).");

        var body = new JsonObject
        {
            ["proc"]               = proc,
            ["clave"]              = clave,
            ["proc_licencias"]     = lic,
            ["reemplazarConector"] = reemplazarConector,
            ["proc_sub"]           = sub,
        };

        return (body, null);
    }

    /// <summary>Extrae el resultado OK/ERROR del cuerpo. Busca en <pre> del HTML legacy del bridge.</summary>
    private static (bool exito, string? detalle) ExtraerResultado(string cuerpo)
    {
        var inicio = cuerpo.IndexOf("<pre", StringComparison.OrdinalIgnoreCase);
        if (inicio < 0) return (false, null);
        // Skips past the attributes of the opening tag to the start of its content.
        var ini2 = cuerpo.IndexOf('>', inicio) + 1;
        var fin  = cuerpo.IndexOf("</pre>", ini2, StringComparison.OrdinalIgnoreCase);
        if (fin < 0) return (false, null);
        var inner = System.Net.WebUtility.HtmlDecode(cuerpo[ini2..fin].Trim());
        var lineas = inner.Split('\n').Select(l => l.TrimEnd('\r')).Where(l => l.Length > 0).ToArray();
        if (lineas.Length == 0) return (false, null);
        // Success needs a case-sensitive "OK" and no "ERROR" in any case, so "OK" then "error x"
        // counts as a failure. The returned detail is the last non-empty line.
        var exito = inner.Contains("OK", StringComparison.Ordinal)
                    && !inner.Contains("ERROR", StringComparison.OrdinalIgnoreCase);
        return (exito, lineas[^1]);
    }

    /// <summary>Cuenta los subdominios indicados en el parámetro del puente.</summary>
    private static int ContarSubs(JsonNode? nodo)
    {
        // A missing, non-string or blank value counts as zero subdomains.
        if (nodo is not JsonValue valor || !valor.TryGetValue<string>(out var texto) || string.IsNullOrWhiteSpace(texto))
            return 0;
        // Splits on newline, comma or semicolon and drops empty pieces, so "s1,,s2;s3" counts 3.
        return texto.Split(new[] { '\n', ',', ';' }, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries).Length;
    }

    /// <summary>Inserta una entrada en el log de auditoría del CPanel destino. Sus fallos no bloquean la operación.</summary>
    private async Task RegistrarAuditAsync(string usuario, string? ip, string accion, string detalle)
    {
        // This debug entry is written even when the remote audit is skipped.
        _log.LogDebug("Auditoría antispam: usuario={Usuario} accion={Accion} detalle={Detalle}", usuario, accion, detalle);
        try
        {
            var licenseKey = _cfg["BridgeWeb:LicenseKey"];
            // Without BridgeWeb:LicenseKey, the remote audit is skipped silently.
            if (string.IsNullOrWhiteSpace(licenseKey)) return;
            // The logged action becomes "ACCESO_" plus the upper-cased action, such as
            // ACCESO_DENY.
            await Bridge.BridgeClient.LogActividadAsync(licenseKey,
                usuario, $"ACCESO_{accion.ToUpperInvariant()}", detalle, ip);
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Auditoría antispam falló (no bloquea la operación)");
        }
    }

    /// <summary>Detalle de auditoría ≤ 255 chars (límite VARCHAR del log). Preserva la línea más relevante de la respuesta del bridge.</summary>
    private static string BuildDetalle(string accion, bool exito, int subsCount, string? detalleCorto)
    {
        var nota = detalleCorto;
        // Produces text such as "ALLOW OK subs=1 nota=done", and leaves out the note when none was
        // found.
        var s = $"{accion} {(exito ? "OK" : "ERROR")} subs={subsCount}" + (string.IsNullOrWhiteSpace(nota) ? "" : $" nota={nota}");
        // Longer text is cut to its first 255 characters, so the end of the note is lost.
        return s.Length <= 255 ? s : s[..255];
    }
}
