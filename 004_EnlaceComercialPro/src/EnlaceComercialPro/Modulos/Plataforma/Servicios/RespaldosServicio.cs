/*
 * Serves the automatic-backup module: it reads and saves the backup policy, lists backup files,
 * returns run history and a 30-day dashboard, and starts read-only restore tests. Each public
 * method opens its own SqlConnection from the stored connection string and delegates queries to
 * PerfilServicio. Path checks go through ValidarRuta, which combines the root list, the host
 * resolver and ReglasRespaldos.RutaSegura. Listing files and starting a restore test both re-read
 * the stored destination and validate it before touching the disk. Backup progress comes from
 * static members of RespaldoAutomaticoServicio rather than from the database.
 */
using Microsoft.Data.SqlClient;
using System.Net.Sockets;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Anatomía del módulo "Respaldos Auto": política de respaldo, archivos,
/// historial, tablero y prueba de restauración. La validación de rutas vive
/// en ReglasRespaldos.
/// </summary>
public sealed class RespaldosServicio
{
    private readonly string _cs;
    private readonly Microsoft.AspNetCore.Hosting.IWebHostEnvironment _env;
    /// <summary>
    /// The configured string is used as given, so every connection in this class shares its
    /// certificate setting.
    /// </summary>
    public RespaldosServicio(Microsoft.Extensions.Configuration.IConfiguration configuration, Microsoft.AspNetCore.Hosting.IWebHostEnvironment env)
    { _env = env; _cs = configuration.GetConnectionString("SqlServer") ?? ""; }

    internal string Cadena => _cs;

    /// <summary>
    /// Roots handed to ReglasRespaldos.RutaSegura as the second argument when ValidarRuta runs.
    /// </summary>
    private IEnumerable<string> RaicesPermitidas() => new[] {
        AppContext.BaseDirectory, _env.ContentRootPath, _env.WebRootPath,
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"EnlaceComercialPro\locks"),
        Environment.GetFolderPath(Environment.SpecialFolder.Windows),
        Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
        Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) };

    // Resuelve el host de la ruta: un host sin resolver, o que resuelve a una
    // dirección fuera de la red local, sin destino o de multidifusión, se rechaza.
    private static string? ResolverPermitido(string host)
    {
        System.Net.IPAddress[] ips;
        try
        {
            // Task.Wait throws an AggregateException when the lookup fails, and the catch below
            // turns it into the same message as a timeout.
            var task = System.Net.Dns.GetHostAddressesAsync(host);
            // Timeout acotado: un resolver inactivo no bloquea la peticion HTTP.
            if (!task.Wait(TimeSpan.FromSeconds(2)))
                return $"El host de la ruta no resolvió: {host}.";
            // Reached only after Wait has returned true, so reading Result here does not block.
            ips = task.Result;
        }
        catch
        {
            return $"El host de la ruta no resolvió: {host}.";
        }
        if (ips.Length == 0)
            return $"El host de la ruta no resolvió: {host}.";
        // One disallowed address rejects the whole host, even when its other addresses are local.
        foreach (var ip in ips)
        {
            var v = ip.IsIPv4MappedToIPv6 ? ip.MapToIPv4() : ip;
            if (!ReglasRespaldos.EsDireccionLocal(v)
                || v.Equals(System.Net.IPAddress.Any) || v.Equals(System.Net.IPAddress.IPv6Any)
                || v.AddressFamily == AddressFamily.InterNetwork
                    && v.GetAddressBytes()[0] >= 224
                || v.IsIPv6Multicast)
                return $"El host \"{host}\" resuelve a {v} y está bloqueado por política interna.";
        }
        // Null means allowed; any other return value is the rejection message.
        return null;
    }

    /// <summary>
    /// Returns null when the path passes and an error message otherwise.
    /// </summary>
    public string? ValidarRuta(string ruta) => ReglasRespaldos.RutaSegura(ruta, RaicesPermitidas(), ResolverPermitido);

    public async Task<string> RutaAsync()
    {
        using var db = new SqlConnection(_cs);
        return await RutaDb(db);
    }

    /// <summary>
    /// A null or empty stored destination falls back to C:\Respaldos, the same default
    /// PoliticaAsync shows.
    /// </summary>
    private static async Task<string> RutaDb(SqlConnection db) => (await PerfilServicio.RutaRespaldos(db)) is { } s && s.Length > 0 ? s : @"C:\Respaldos";

    public async Task<object> PoliticaAsync()
    {
        using var db = new SqlConnection(_cs);
        var p = await PerfilServicio.ParametrosExtendidos(db);
        string habilitado = "0", hora = "04:00", ruta = @"C:\Respaldos", lista = "[]", incluir = "0", formato = "0";
        int retencion = 4;
        // Each stored key overrides its default and unknown keys are ignored; a null value also
        // falls back to the default.
        foreach (var kv in p) switch (kv.Clave)
        {
            case ReglasRespaldos.PrmHabilitado: habilitado = kv.Valor ?? "0"; break;
            case ReglasRespaldos.PrmHora: hora = kv.Valor ?? "04:00"; break;
            case ReglasRespaldos.PrmDestino: ruta = kv.Valor ?? @"C:\Respaldos"; break;
            // A failed parse leaves retencion at 0, and the check below turns it into 4.
            case ReglasRespaldos.PrmRetencion: int.TryParse(kv.Valor, out retencion); break;
            case ReglasRespaldos.PrmListaBases: lista = kv.Valor ?? "[]"; break;
            case ReglasRespaldos.PrmIncluirContabilidad: incluir = kv.Valor ?? "0"; break;
            case ReglasRespaldos.PrmFormatoBritevex: formato = kv.Valor ?? "0"; break;
        }
        // For example, "abc" or "1" both become 4, while "7" stays 7.
        if (retencion < 2) retencion = 4; // ni 0 desactiva ni menos de 2
        var baseDatos = await PerfilServicio.BaseDatosActual(db);
        return new
        {
            success = true,
            enabled = habilitado == "1",
            time = hora,
            path = ruta,
            retention = retencion,
            allowedDbs = lista,
            incluirContabilidad = incluir == "1",
            formatoBritevex = formato == "1",
            databaseName = baseDatos,
            isBackingUp = RespaldoAutomaticoServicio.EnCurso,
            lastBackupStatus = RespaldoAutomaticoServicio.UltimoEstado,
            lastBackupFailed = RespaldoAutomaticoServicio.UltimoFallo
        };
    }

    // Historial reciente de corridas de respaldo.
    public async Task<IEnumerable<object>> HistorialAsync()
    { using (var db = new SqlConnection(_cs)) return await PerfilServicio.Respaldos(db); }

    // Tablero derivado de respaldos: SOLO lectura, con el resumen de los
    // ultimos 30 dias y las corridas recientes.
    public async Task<object> TableroAsync()
    {
        using var db = new SqlConnection(_cs);
        await db.OpenAsync();
        string proxima = ""; bool offsite = false, habilitado = false;
        foreach (var kv in await PerfilServicio.ParametrosRespaldo(db)) switch (kv.Clave)
        {
            case ReglasRespaldos.PrmHora: proxima = kv.Valor ?? ""; break;
            case ReglasRespaldos.PrmOffsiteHabilitado: offsite = (kv.Valor ?? "") == "1"; break;
            case ReglasRespaldos.PrmHabilitado: habilitado = (kv.Valor ?? "") == "1"; break;
        }
        // A disabled policy reports "Desactivado" instead of the next hour.
        if (!habilitado) proxima = "Desactivado";
        // Before run history has been migrated, the dashboard returns zero counts and no recent
        // runs instead of querying the summary.
        if (!await PerfilServicio.CorridasMigradas(db))
            return new
            {
                migrado = false,
                proximaHora = proxima,
                offsiteHabilitado = offsite,
                total30 = 0,
                ok30 = 0,
                fallo30 = 0,
                tasaExito = (int?)null,
                ultimaLocalOk = (string?)null,
                ultimaOffsiteOk = (string?)null,
                recientes = new object[0]
            };
        // Read as dynamic, so a missing property on the summary fails at runtime, not at compile
        // time.
        dynamic resumen = await PerfilServicio.ResumenCorridas(db);
        int total = resumen.Total;
        int ok = resumen.Ok;
        int fallo = resumen.Fallo;
        var recientes = await PerfilServicio.RespaldosRecientes(db);
        return new
        {
            migrado = true,
            proximaHora = proxima,
            offsiteHabilitado = offsite,
            total30 = total,
            ok30 = ok,
            fallo30 = fallo,
            tasaExito = total <= 0 ? (int?)null : (int)Math.Round(100.0 * ok / total),
            ultimaLocalOk = (string)resumen.UltimaLocalOk,
            ultimaOffsiteOk = (string)resumen.UltimaOffsiteOk,
            ultimaDrillOk = (string)resumen.UltimaDrillOk,
            recientes
        };
    }

    public async Task<List<object>> ArchivosAsync()
    {
        var r = await RutaAsync();
        // An invalid or missing destination yields an empty list rather than an error.
        if (ValidarRuta(r) is not null) return new List<object>();
        var dir = new DirectoryInfo(r);
        if (!dir.Exists) return new List<object>();
        // Any name containing ".bak" matches, so "ventas.bak.zip" is listed; files are ordered
        // newest first and sizes are shown in MB, where 5242880 bytes becomes "5.00".
        return dir.GetFiles().Where(f => f.Name.EndsWith(".bak", StringComparison.OrdinalIgnoreCase) || f.Name.Contains(".bak", StringComparison.OrdinalIgnoreCase)).OrderByDescending(f => f.LastWriteTime).Select(f => (object)new { nombre = f.Name, fecha = f.LastWriteTime.ToString("yyyy-MM-dd HH:mm"), sizeMb = (f.Length / 1024.0 / 1024.0).ToString("0.00") }).ToList();
    }

    /// <summary>
    /// Returns null on success or a message describing why nothing was saved.
    /// </summary>
    public async Task<string?> GuardarPoliticaAsync(BackupSettingsRequest req, string hora, string ruta, int retencion, string usuario)
    {
        using var db = new SqlConnection(_cs);
        await db.OpenAsync();
        var bases = req.AllowedDbs ?? new List<string>();
        if (bases.Count > 256) return "Se excede el máximo de bases de datos permitidas.";
        var disponibles = await PerfilServicio.BasesRespaldables(db);
        // bases2 is the list that gets stored, and check is non-null when the requested list is
        // rejected.
        var check = ReglasRespaldos.BasesValidas(bases, disponibles, out var bases2);
        if (check is not null) return check;
        // A disabled policy may be saved with no databases, but an enabled one needs a database or
        // accounting.
        if (req.Enabled && bases2.Count == 0 && !req.IncluirContabilidad) return "Debe haber al menos una base o activar contabilidad.";
        // The Britevex format is stored as "1" only when accounting is also included.
        await PerfilServicio.EscribirExtendido(db, new[] {
            (ReglasRespaldos.PrmHabilitado, req.Enabled ? "1" : "0"), (ReglasRespaldos.PrmHora, hora), (ReglasRespaldos.PrmDestino, ruta),
            (ReglasRespaldos.PrmRetencion, retencion.ToString()),
            (ReglasRespaldos.PrmListaBases, System.Text.Json.JsonSerializer.Serialize(bases2)),
            (ReglasRespaldos.PrmIncluirContabilidad, req.IncluirContabilidad ? "1" : "0"),
            (ReglasRespaldos.PrmFormatoBritevex, req.IncluirContabilidad && req.FormatoBritevex ? "1" : "0")
        }, usuario, ReglasRespaldos.DetallePolitica(req.Enabled, hora, ruta, retencion, bases2.Count, req.IncluirContabilidad, req.FormatoBritevex));
        return null;
    }

    // El archivo debe quedar dentro de la carpeta de respaldos una vez resuelta su ruta completa.
    private static bool DentroDeCarpeta(string carpeta, string archivo)
    {
        // The trailing separator keeps C:\Respaldos2\x.bak from passing as inside C:\Respaldos.
        var baseCompleta = Path.GetFullPath(carpeta);
        if (!Path.EndsInDirectorySeparator(baseCompleta)) baseCompleta += Path.DirectorySeparatorChar;
        // GetFullPath collapses "..", so "..\x.bak" resolves outside the folder and fails; a
        // rooted archivo replaces the base and is rejected unless it lies inside.
        var completa = Path.GetFullPath(Path.Combine(baseCompleta, archivo));
        // The length check rejects names such as "." that resolve to the folder itself.
        return completa.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase) && completa.Length > baseCompleta.Length;
    }

    public async Task BitacoraAsync(string usuario, string accion, string detalle)
    { using var db = new SqlConnection(_cs); await Sql.BitacoraAsync(db, usuario, accion, detalle); }

    /// <summary>
    /// The destination is checked first, then file containment and existence, and the restore
    /// starts only after both checks pass.
    /// </summary>
    public async Task<(InicioPruebaRestauracion Estado, string? Mensaje)> IniciarPruebaRestauracionAsync(string archivo, string usuario)
    {
        using var db = new SqlConnection(_cs);
        await db.OpenAsync();
        var ruta = await RutaDb(db);
        var mal = ValidarRuta(ruta);
        if (mal is not null) return (InicioPruebaRestauracion.RutaInvalida, mal);
        if (!DentroDeCarpeta(ruta, archivo) || !File.Exists(Path.Combine(ruta, archivo)))
            return (InicioPruebaRestauracion.NoExiste, null);
        // Receives the connection string rather than the open connection; a false result is
        // reported as a test already in progress.
        return PerfilServicio.IniciarRestauracionSoloLectura(_cs, ruta, archivo, usuario)
            ? (InicioPruebaRestauracion.Iniciada, null)
            : (InicioPruebaRestauracion.EnCurso, null);
    }
}
