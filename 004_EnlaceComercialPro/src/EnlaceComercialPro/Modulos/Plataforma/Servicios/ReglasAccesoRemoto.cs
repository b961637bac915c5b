/*
 * Decides which remote callers, tokens, hosts and public URLs the remote-access admin module
 * accepts, and reads the result of the cloudflared install and version commands. The host list is
 * built in steps: HostsFijos gives the built-in entries and Personalizados drops custom entries
 * already among them. Clasificar splits requested domains into those passing EsHostValido and the
 * rest, and ListaFinal merges the fixed and valid ones. UrlPublica then accepts only a URL whose
 * host is in that final list. Every method returns a message or null instead of throwing for bad
 * input.
 */
using System.Net;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

// Reglas puras del módulo admin «Acceso remoto»: IP permitida, formato del
// token, URL pública del túnel, versión e instalación de cloudflared y la
// lista de hosts permitidos.
public static class ReglasAccesoRemoto
{
    public const string MsgTokenInvalido       = "Token inválido. Debe empezar con 'eyJ'.";
    public const string MsgTokenCaracteres     = "Token contiene caracteres no permitidos.";
    public const string MsgDominiosRequeridos  = "dominios es requerido (array).";
    public const string MsgUrlFueraDeDominios  = "La URL pública debe usar uno de los dominios permitidos.";
    public const string ClaveUrlTunelGeneral   = "CloudflareTunnelUrl";

    // <summary>
    // Motivo por el que se rechaza la IP remota, o null si pasa. Si la
    // petición trae encabezados de proxy y llega desde loopback, vino por
    // el túnel y no es acceso local.
    // </summary>
    public static string? MotivoIpRechazada(
        IReadOnlyCollection<string>? lista,
        string? ipRemota,
        bool traeEncabezadoProxy)
    {
        // An empty or missing allow-list rejects every caller before the IP is even looked at.
        if (lista == null || lista.Count == 0)
            return "No hay IPs permitidas configuradas en appsettings.";
        if (ipRemota == null)
            return "No se pudo leer la IP remota.";
        // Only a loopback caller that carries proxy headers is rejected here. An address that does
        // not parse skips this check, and a non-loopback caller with headers goes on to the list
        // check.
        if (traeEncabezadoProxy
            && IPAddress.TryParse(ipRemota, out var ipParseada)
            && IPAddress.IsLoopback(ipParseada))
            return "Rechazado: la petición trae encabezados de proxy (indicio de Cloudflare Tunnel), no es acceso local.";
        // Uses the collection's own lookup on the whole address text, with no parsing or range
        // matching.
        return lista.Contains(ipRemota) ? null : "Rechazado: IP no permitida.";
    }

    // <summary>
    // Formato de token Cloudflare: solo se revisa la apariencia.
    // </summary>
    private static readonly Regex JwtDeCuentaRegex =
        new(@"^eyJ[A-Za-z0-9_\-./]+$", RegexOptions.Compiled);

    // <summary>
    // Encabezados de proxy Cloudflare.
    // </summary>
    public static readonly string[] EncabezadosProxy =
        ["CF-Connecting-IP", "CF-Ray", "X-Forwarded-For", "X-Real-IP"];

    // <summary>
    // Explica por qué se rechaza el token o, si es válido, devuelve null.
    // </summary>
    public static string? ErrorToken(string? token) =>
        string.IsNullOrWhiteSpace(token)
            ? MsgTokenInvalido
            : !token.StartsWith("eyJ")
                ? MsgTokenInvalido
                : !JwtDeCuentaRegex.IsMatch(token)
                    ? MsgTokenCaracteres
                    : null;

    // <summary>
    // Clave de configuración de la URL del túnel para una máquina.
    // </summary>
    public static string ClaveUrlTunel(string machineName) =>
        ClaveUrlTunelGeneral + "_" + machineName;

    // <summary>
    // URL pública deducida de la petición: solo si llegó por Cloudflare y
    // el host no es uno de los hosts propios del túnel.
    // </summary>
    public static string? UrlDesdePeticion(string? cfConnectingIp, string host)
    {
        // Any non-empty Cloudflare header value counts. The host test is a case-sensitive
        // substring search, so a host containing either tunnel domain anywhere yields null.
        return string.IsNullOrEmpty(cfConnectingIp) ||
                host.Contains("cfargotunnel.com") ||
                host.Contains("trycloudflare.com")
            ? null
            : $"https://{host}";
    }

    // <summary>
    // Extrae la versión de la salida cruda de cloudflared --version
    // ("cloudflared version 2026.6.0 (built ...)" -> "2026.6.0").
    // </summary>
    public static string? Version(string? salida)
    {
        // Null output becomes an empty string.
        var limpia = salida?.Trim() ?? "";
        var m = VersionRegex.Match(limpia);
        // When no number of four digits, a dot and more digits is found, the trimmed raw text is
        // returned rather than null.
        return m.Success ? m.Groups[1].Value : limpia;
    }

    private static readonly Regex VersionRegex =
        new(@"(\d{4}\.\d+(?:\.\d+)?)", RegexOptions.Compiled);

    // <summary>
    // La instalación salió bien si el script terminó con 0 o si su salida
    // o su salida de error traen la marca de éxito.
    // </summary>
    public static bool InstalacionOk(int exitCode, string stdout, string stderr) =>
        exitCode == 0 ||
        stdout.Contains("OK ") ||
        stderr.Contains("OK ");

    // <summary>
    // Hosts fijos: los del túnel y el nombre de la máquina, sin vacíos ni
    // repetidos.
    // </summary>
    public static List<string> HostsFijos(string? machineName) =>
        new List<string> { "*.cfargotunnel.com", "*.trycloudflare.com", "historico.ralmedex.mx", machineName ?? "" }
            .Where(x => !string.IsNullOrWhiteSpace(x))
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();

    // <summary>
    // Hosts personalizados (separados por coma), recortados y sin los que
    // ya vienen en la lista fija.
    // </summary>
    public static List<string> Personalizados(string? allowedHosts, IReadOnlyCollection<string> fijos) =>
        (allowedHosts ?? "")
            .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Where(h => !fijos.Contains(h, StringComparer.OrdinalIgnoreCase))
            .ToList();

    // Host de un dominio. Reglas:
    //   - Sin espacios ni caracteres de ruta, correo o consulta.
    //   - Máximo 253 caracteres (estándar DNS).
    //   - Las etiquetas (separadas por '.') son letras, números y '-'.
    //   - Se admite el comodín al inicio ('*.dominio').
    public static bool EsHostValido(string? h)
    {
        if (string.IsNullOrWhiteSpace(h)) return false;
        h = h.Trim().ToLowerInvariant();
        // Length is measured after trimming and lowercasing, before the wildcard prefix is
        // removed.
        if (h.Length > 253) return false;
        if (h.Contains("//")) return false;
        foreach (var ch in h)
        {
            // Whitespace or any of @ / # ? = means a URL, mail address or query was given instead
            // of a bare host.
            if (char.IsWhiteSpace(ch) || ch == '@' || ch == '/' || ch == '#' || ch == '?' || ch == '=')
                return false;
        }
        // Example: "*.ejemplo.com." loses the "*." prefix and the single trailing dot, leaving
        // "ejemplo.com", which has two labels, so the wildcard is accepted; "*.com" leaves one
        // label and fails.
        var parte = h.StartsWith("*.") ? h[2..] : h;
        if (parte.EndsWith(".")) parte = parte[..^1];
        if (parte.Length == 0) return false;
        // El comodín necesita al menos dos etiquetas tras el asterisco.
        if (h.StartsWith("*.") && parte.Split('.').Length < 2) return false;
        // DNS estricto por etiqueta (letras/números/guiones medios).
        foreach (var lbl in parte.Split('.'))
        {
            // Each label must be 1 to 63 characters, so "a..b" produces an empty label and fails.
            if (lbl.Length == 0 || lbl.Length > 63) return false;
            if (lbl.StartsWith("-") || lbl.EndsWith("-")) return false;
            foreach (var ch in lbl)
            {
                // IsAsciiLetterOrDigit rejects accented and other non-ASCII letters, so
                // international names pass only in their ASCII form.
                if (!char.IsAsciiLetterOrDigit(ch) && ch != '-') return false;
            }
        }
        return true;
    }

    // <summary>
    // Normaliza los dominios (recorte, minúsculas, sin vacíos ni repetidos)
    // y los separa en hosts válidos y los que no lo son.
    // </summary>
    public static (List<string> hosts, List<string> soloAmail)
        Clasificar(IEnumerable<string> dominios)
    {
        // Null entries become empty and are dropped, and a repeated domain keeps the position of
        // its first occurrence.
        var arr = dominios
            .Select(x => (x ?? "").Trim().ToLowerInvariant())
            .Where(x => x.Length > 0)
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();
        var hosts = new List<string>();
        var soloAmail = new List<string>();
        foreach (var d in arr)
        {
            // Entries that fail EsHostValido are not discarded; they are returned in soloAmail.
            if (EsHostValido(d))
                hosts.Add(d);
            else
                soloAmail.Add(d);
        }
        return (hosts, soloAmail);
    }

    // Lista final: primero los fijos, luego los válidos, sin repetir.
    public static List<string> ListaFinal(IEnumerable<string> fijos, IEnumerable<string> validos) =>
        fijos.Concat(validos).Distinct(StringComparer.OrdinalIgnoreCase).ToList();

    // URL pública pedida, normalizada a https si no trae esquema; debe usar
    // uno de los hosts de la lista final.
    public static (string? url, string? error) UrlPublica(
        string? pedida, IReadOnlyCollection<string> final)
    {
        // A blank URL returns MsgDominiosRequeridos.
        if (string.IsNullOrWhiteSpace(pedida))
            return (null, MsgDominiosRequeridos);

        var u = pedida.Trim();
        if (!u.StartsWith("http://", StringComparison.OrdinalIgnoreCase) &&
            !u.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            u = "https://" + u;

        return Uri.TryCreate(u, UriKind.Absolute, out var uri)
            ? final.Contains(uri.Host, StringComparer.OrdinalIgnoreCase)
                ? (u.TrimEnd('/'), null)
                : (null, MsgUrlFueraDeDominios)
            : (null, MsgUrlFueraDeDominios);
    }
}
