/*
 * Helpers for hosting the portal: the service name, default addresses and upload limit, where each
 * branding file goes, the project root above build output, and the host names to serve.
 * HostnamesDeEntorno splits an environment value, MezclarHostnames merges it into the existing
 * names, and ComoConfiguracion turns the result into indexed keys. AllowedHostsEsComodin and
 * HostsReenviados each read the AllowedHosts text on their own.
 */
using System.IO;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Reglas puras del portal kiosco (testeables sin IIS/NETSH/windows services).</summary>
public static class ReglasHostPortal
{
    public const string NombreServicio = "EnlaceComercialPro_Web";
    public const string UrlHttpPorDefecto = "http://127.0.0.1:7279";
    /// <summary>
    /// Equals the default HTTP port plus DesfaseHttps (7279 + 164 = 7443), and is also what
    /// PuertoHttps returns when the URL cannot be parsed.
    /// </summary>
    public const int PuertoHttpsPorDefecto = 7443;
    public const int DesfaseHttps = 164;
    public const long LimiteSubidaBytes = 30L * 1024 * 1024;
    /// <summary>Archivos de marca aceptados.</summary>
    public static readonly string[] ArchivosMarca = { "logo.png", "icono.png", "nombre.txt", "favicon.ico" };

    /// <summary>Destino del archivo de marca.</summary>
    public static string DestinoMarca(string archivo)
        => string.Equals(archivo, "favicon.ico")
            ? "favicon.ico" : "marca";

    /// <summary>La raíz del proyecto. Sube desde el ContentRoot mientras él o alguno de
    /// sus tres ancestros sea la carpeta de salida de compilación.</summary>
    public static string RaizProyecto(string contentRoot)
    {
        // Climbs while this folder or any of its three nearest ancestors is named bin, so the walk
        // ends just above bin. Example: /src/App/bin/Debug/net8.0 climbs through Debug and bin and
        // stops at /src/App.
        var dir = new DirectoryInfo(contentRoot);
        while (dir != null
            && (EsCarpetaSalida(dir)
                || EsCarpetaSalida(dir.Parent)
                || EsCarpetaSalida(dir.Parent?.Parent)
                || EsCarpetaSalida(dir.Parent?.Parent?.Parent)))
            dir = dir.Parent;
        // Null only when the climb ran past the top of the tree; the untouched contentRoot is then
        // returned.
        return dir?.FullName ?? contentRoot;
    }

    /// <summary>Puerto HTTPS por defecto de una URL http: N→(N+164); URL inválida→7443.</summary>
    public static int PuertoHttps(string urlHttp)
    {
        try { return new Uri(urlHttp ?? "").Port + DesfaseHttps; }
        catch { return PuertoHttpsPorDefecto; }
    }

    /// <summary>Hostnames extra del entorno, split por , y ;.</summary>
    public static string[] HostnamesDeEntorno(string valor)
    {
        if (string.IsNullOrWhiteSpace(valor)) return Array.Empty<string>();
        // Example: "a.com; b.com,,c" gives [a.com, b.com, c]; duplicates are kept here and are
        // removed only when merged.
        return valor.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
    }

    /// <summary>Mezcla existentes + del entorno preservando orden y sin duplicados
    /// (case-insensitive). Descarta los existentes vacíos.</summary>
    public static List<string> MezclarHostnames(IEnumerable<string> existentes, IEnumerable<string> delEntorno)
    {
        var baseLimpia = existentes
            .Where(x => !string.IsNullOrWhiteSpace(x))
            .Select(x => x!)
            .ToList();
        var set = new HashSet<string>(baseLimpia, StringComparer.OrdinalIgnoreCase);
        var res = new List<string>(baseLimpia);
        // Duplicates already among the existing names survive, since only incoming names are
        // checked against the set. Example: existing [Kiosco.local] and incoming [kiosco.local,
        // otro] give [Kiosco.local, otro], the first spelling winning.
        foreach (var h in delEntorno)
            if (set.Add(h)) res.Add(h);
        return res;
    }

    /// <summary>Configuración indexada de hostnames: kiosco_i → hostname i.</summary>
    public static Dictionary<string, string> ComoConfiguracion(IReadOnlyList<string> hostnames)
    {
        var d = new Dictionary<string, string>();
        for (int i = 0; i < hostnames.Count; i++) d[$"kiosco_{i}"] = hostnames[i];
        return d;
    }

    /// <summary>True si AllowedHosts es exactamente "*".</summary>
    public static bool AllowedHostsEsComodin(string? allowedHosts)
        => (allowedHosts ?? "").Trim() == "*";

    /// <summary>Hosts de AllowedHosts (split por ; y ,) sin vacíos ni "*".</summary>
    public static List<string> HostsReenviados(string? allowedHosts)
        => (allowedHosts ?? "").Split(new[] { ';', ',' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(h => h.Trim())
            .Where(h => h.Length > 0 && h != "*")
            .ToList();

    /// <summary>
    /// Null yields false, which lets RaizProyecto test Parent chains that run off the top of the
    /// tree; the match ignores case, so Bin also counts.
    /// </summary>
    internal static bool EsCarpetaBin(DirectoryInfo? d) => EsCarpetaSalida(d);

    internal static bool EsCarpetaSalida(DirectoryInfo? d)
        => d != null && d.Name.Equals("bin", StringComparison.OrdinalIgnoreCase);
}
