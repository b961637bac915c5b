/*
 * What the installation wizard (SetupInstalacionServicio) calls: field checks, building and
 * testing the connection string, creating the database, the schema migration, the master-database
 * script, the first administrator, the appsettings.json pointers and the welcome mail text.
 */
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Static helpers for the installation wizard: field checks, building and testing the connection
/// string, reading log lines and seeding the admin user. Each step reports through plain strings. A
/// line that starts with the ❌ marker in Error counts as a failure, and HayErrores and MensajeFallo
/// look for that marker.
/// </summary>
public static class SetupWizardService
{
    /// <summary>
    /// Marks a log line as a failure. The readers trim both the line and this constant before
    /// comparing, so the trailing space is not needed for a match.
    /// </summary>
    private const string Error = "❌ ";

    /// <summary>
    /// Keeps only the digits, so "06 600" becomes "06600". Null becomes an empty string, which
    /// ValidarCampos then rejects for not having 5 characters.
    /// </summary>
    public static string NormalizarCodigoPostal(string? cp) => new string((cp ?? "").Where(char.IsDigit).ToArray());

    /// <summary>Mensaje del primer campo invalido, o null.</summary>
    public static string? ValidarCampos(string nombre, string email, string cp)
    {
        if (string.IsNullOrWhiteSpace(nombre)) return "Captura el nombre de la empresa.";
        // Emailv.Valido accepts an empty address, so the empty case is caught separately and gets
        // its own prompt. Any other failure returns Valido's message.
        if (!Emailv.Valido(email, out var error) || email.Length == 0) return email.Length == 0 ? "Captura el correo de bienvenida." : error;
        // Only the length is checked here. A value that has passed through NormalizarCodigoPostal
        // already holds nothing but digits.
        if (cp.Length != 5) return "El código postal debe tener 5 dígitos.";
        return null;
    }

    /// <summary>Una intencion de pago pide el correo de respaldo de la licencia.</summary>
    public static bool IntencionPagoReclamaCorreoBienvenida(string? intencionPago, string? emailRespaldo) =>
        !string.IsNullOrWhiteSpace(intencionPago) && string.IsNullOrWhiteSpace(emailRespaldo);

    /// <summary>La cadena capturada; con una base indicada, apuntada a ella.</summary>
    public static string ConstruirCadenaConexion(Dictionary<string, string> data, string? baseDatos)
    {
        // A missing ConnectionString key gives an empty builder. A string the builder cannot parse
        // throws from this constructor.
        var b = new SqlConnectionStringBuilder(data.GetValueOrDefault("ConnectionString") ?? "");
        // A blank baseDatos keeps whatever catalog the captured string already names.
        if (!string.IsNullOrWhiteSpace(baseDatos)) b.InitialCatalog = baseDatos;
        return b.ConnectionString;
    }

    /// <summary>
    /// Parsing the string and writing it back rewrites it in the builder's own form. Invalid input
    /// throws.
    /// </summary>
    public static string NormalizarCadenaConexion(string cadena) => new SqlConnectionStringBuilder(cadena).ConnectionString;

    public static string ResolverBaseMaestra(IConfiguration config, string cadena) =>
        EnlaceComercialPro.Services.Maestra.BaseMaestra.NombreParaSetup(config, cadena);

    public static IEnumerable<string> ProbarConexionSetup(string cadena)
    {
        // The builder is created inside the try, so a malformed string is also reported as a ❌
        // line and never thrown. The result is always exactly one line.
        try
        {
            using var cn = new SqlConnection(cadena);
            cn.Open();
            return new[] { $"✅ Conexión a {cn.DataSource}/{cn.Database} correcta." };
        }
        catch (Exception ex)
        {
            return new[] { Error + "No se pudo conectar: " + ex.Message };
        }
    }

    /// <summary>
    /// Leading whitespace on each line is ignored, so "  ❌ x" counts as an error.
    /// </summary>
    public static bool HayErrores(IEnumerable<string> logs) => logs.Any(l => l.TrimStart().StartsWith(Error.Trim()));

    public static string DescribirServidor(Dictionary<string, string> data)
    {
        // Returns only the server part. A string the builder cannot parse yields the placeholder
        // text instead of an exception.
        try { return new SqlConnectionStringBuilder(data.GetValueOrDefault("ConnectionString") ?? "").DataSource; }
        catch { return "(cadena inválida)"; }
    }

    /// <summary>
    /// Joins only the trimmed ❌ lines, separated by spaces. For example, with the logs ["🗄️ Base X
    /// creada.", "❌ sin acceso"] and the server srv, it gives "La instalación contra srv falló: ❌
    /// sin acceso".
    /// </summary>
    public static string MensajeFallo(IEnumerable<string> logs, string servidor, bool esBorrador) =>
        (esBorrador ? "La prueba" : "La instalación") + $" contra {servidor} falló: "
        + string.Join(" ", logs.Where(l => l.TrimStart().StartsWith(Error.Trim())).Select(l => l.Trim()));

    /// <summary>Crea el usuario admin (rol SuperAdmin) con una contraseña aleatoria que se restablece por correo.</summary>
    public static async Task<string> SembrarAdminAsync(string cadena, string nombre, string email, string cp, string emailRespaldo)
    {
        await using var cn = new SqlConnection(cadena);
        await cn.OpenAsync();
        // An existing row for admin stops the seeding, so running the wizard again leaves that
        // user and its password untouched.
        if (await cn.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM ECP_Usuarios WHERE Usuario = @u", new { u = "admin" }) > 0)
            return "Existente";
        // 24 random bytes encode to a 32-character Base64 password. Only its hash is stored, and
        // the value itself is not returned.
        var clave = Convert.ToBase64String(System.Security.Cryptography.RandomNumberGenerator.GetBytes(24));
        // The new user is active, has the role SuperAdmin and the permission list "*", and its
        // creation time comes from the server's GETDATE().
        await cn.ExecuteAsync(
            "INSERT INTO ECP_Usuarios (Usuario, Password, NombreCompleto, Rol, Activo, FechaCreacion, Permisos, Email) VALUES (@u, @p, @n, @r, 1, GETDATE(), @permisos, @e)",
            new { u = "admin", p = PasswordHashingService.HashPassword(clave), n = nombre, r = "SuperAdmin", permisos = "*", e = email });
        return "Creado";
    }

    /// <summary>
    /// A state other than the two known ones is shown as is after the prefix.
    /// </summary>
    public static string DescribirEstadoAdmin(string estado) => estado switch
    {
        "Creado" => "👤 Usuario admin creado.",
        "Existente" => "👤 El usuario admin ya existía.",
        _ => "👤 Usuario admin: " + estado,
    };
}

/// <summary>
/// Keeps the master connection string in one shared instance, together with static steps that
/// create the tenant database, migrate its schema and run the master script.
/// </summary>
public sealed class DatabaseProvisioningService
{
    public static DatabaseProvisioningService Instancia { get; } = new();

    public string? CadenaMaestra { get; private set; }

    /// <summary>
    /// Replaces any earlier value. CadenaMaestra stays null until this is called.
    /// </summary>
    public void Registrar(string cadenaMaestra) => CadenaMaestra = cadenaMaestra;

    public static List<string> CrearBaseSiFalta(string cadena, ILogger logger)
    {
        var logs = new List<string>();
        try
        {
            var b = new SqlConnectionStringBuilder(cadena);
            var db = b.InitialCatalog;
            // A string with no catalog does nothing. The empty list then reads as a step without
            // errors.
            if (string.IsNullOrWhiteSpace(db)) return logs;
            // Connects to master, because the target database may not exist yet and so cannot be
            // opened.
            b.InitialCatalog = "master";
            using var cn = new SqlConnection(b.ConnectionString);
            cn.Open();
            // QUOTENAME brackets the name inside the dynamic CREATE. The batch returns 1 when it
            // created the database and 0 when it already existed.
            var creada = cn.ExecuteScalar<int>(
                "IF DB_ID(@db) IS NULL BEGIN DECLARE @s nvarchar(max) = N'CREATE DATABASE ' + QUOTENAME(@db); EXEC (@s); SELECT 1; END ELSE SELECT 0;",
                new { db });
            logs.Add(creada == 1 ? $"🗄️ Base {db} creada." : $"🗄️ Base {db} existente.");
        }
        catch (Exception ex)
        {
            // The failure is logged and also returned as a ❌ line instead of being thrown, so the
            // caller can detect it with HayErrores.
            logger.LogWarning(ex, "Instalador: no se pudo crear la base");
            logs.Add("❌ No se pudo crear la base: " + ex.Message);
        }
        return logs;
    }

    /// <summary>
    /// Returns the log lines that EcpSchemaInstaller.Install produces for the tenant string.
    /// </summary>
    public static IEnumerable<string> MigrarEsquema(string cadena, string maestra, ILogger logger) =>
        EnlaceComercialPro.Services.EcpSchemaInstaller.Install(cadena);

    /// <summary>Aplica el script de la base maestra (recurso incrustado *.Maestra.sql), lote por lote (GO).</summary>
    public static (bool Ok, int Lotes, string? Error) EjecutarScriptMaestra(string cadenaMaestra, string maestra, Action<string> log)
    {
        var asm = typeof(DatabaseProvisioningService).Assembly;
        // Takes the first embedded resource whose name ends in .Maestra.sql, ignoring case. If
        // there is none, a failure is returned before any connection is opened.
        var recurso = asm.GetManifestResourceNames().FirstOrDefault(n => n.EndsWith(".Maestra.sql", StringComparison.OrdinalIgnoreCase));
        if (recurso == null) return (false, 0, "el script de la base maestra no está incluido en el programa");
        try
        {
            using var lector = new StreamReader(asm.GetManifestResourceStream(recurso)!);
            // Splits on lines that hold only GO, in any case and with optional surrounding spaces,
            // then drops blank pieces. For example, "A\nGO\n\nGO\nB" yields two batches, A and B.
            var lotes = Regex.Split(lector.ReadToEnd(), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase)
                .Where(l => !string.IsNullOrWhiteSpace(l)).ToList();
            using var cn = new SqlConnection(cadenaMaestra);
            cn.Open();
            // Batches run in file order on one connection. An error stops at the failing batch,
            // and the catch then reports 0 batches.
            foreach (var lote in lotes) cn.Execute(lote);
            return (true, lotes.Count, null);
        }
        catch (Exception ex)
        {
            // The message is both sent through log and returned in the tuple.
            log("❌ " + ex.Message);
            return (false, 0, ex.Message);
        }
    }
}

public static class BridgeProbe
{
    /// <summary>Registra la empresa de la cadena en el pool de bridges y describe el resultado.</summary>
    public static Task<string> ConectarAsync(string cadena, EnlaceComercialPro.Services.BridgePoolRegistry registry, ILogger logger, object? opciones)
    {
        // The tenant is keyed by the catalog in the string. The lookup is synchronous, so the task
        // returned is already complete.
        var db = new SqlConnectionStringBuilder(cadena).InitialCatalog;
        var ep = registry.Resolve(db);
        return Task.FromResult(ep != null
            ? $"🔌 Bridge de {db}: {ep.BaseUrl}"
            : $"🔌 Sin bridge registrado para {db}; se conectará al levantar el sistema.");
    }
}

public static class AppSettingsLock
{
    /// <summary>
    /// ArchivoConfiguracion.BloquearAsync throws TimeoutException if the wait expires. Disposing
    /// the returned object releases the lock once.
    /// </summary>
    public static Task<IDisposable> AdquirirAsync(int milisegundos) => ArchivoConfiguracion.BloquearAsync(milisegundos);
}

public static class LicensingService
{
    /// <summary>
    /// Points to appsettings.json in the application's base directory.
    /// </summary>
    public static string ResolveAppSettingsPath() => ArchivoConfiguracion.Ruta;

    /// <summary>Escribe en un temporal de la misma carpeta y lo mueve encima, para no dejar el archivo a medias.</summary>
    public static async Task EscribirAppsettingsMismaCarpetaAsync(string ruta, string contenido)
    {
        // The temporary file sits beside the target so that the move replaces it within the same
        // folder. A .tmp file left by an earlier run is overwritten.
        var tmp = ruta + ".tmp";
        await File.WriteAllTextAsync(tmp, contenido);
        File.Move(tmp, ruta, true);
    }

    public static void ExplicarFallo(string mensaje)
    {
        Console.ForegroundColor = ConsoleColor.DarkYellow;
        // The colour is reset right after the line, so later console output keeps the default
        // colour.
        Console.WriteLine("[SETUP] " + mensaje);
        Console.ResetColor();
    }
}

public static class SystemMailTemplate
{
    public static (string Asunto, string Texto, string Html) Welcome(string nombre, string equipo, int puerto)
    {
        var url = $"http://{equipo}:{puerto}/";
        var texto = $"Bienvenido a Enlace Comercial Pro, {nombre}. El portal quedó instalado en {url}. Entra con el usuario admin.";
        // Only nombre is HTML-encoded. The URL is inserted as built.
        var html = $"<p>Bienvenido a Enlace Comercial Pro, <b>{System.Net.WebUtility.HtmlEncode(nombre)}</b>.</p><p>El portal quedó instalado en <a href=\"{url}\">{url}</a>. Entra con el usuario <b>admin</b>.</p>";
        return ("Bienvenido a Enlace Comercial Pro", texto, html);
    }
}

public static class Emailv
{
    private static readonly Regex Forma = new(@"^[^@\s]+@[^@\s]+\.[^@\s]+$", RegexOptions.Compiled);

    /// <summary>Vacio es valido (campo opcional). Si es valido, norm trae el correo normalizado; si no, el mensaje.</summary>
    public static bool Valido(string? email, out string norm)
    {
        var e = (email ?? "").Trim().ToLowerInvariant();
        if (e.Length == 0 || Forma.IsMatch(e)) { norm = e; return true; }
        // The message quotes the input as given, not the normalised value.
        norm = $"El correo «{email}» no es válido.";
        return false;
    }
}

public static class LoggerFlushExtensions
{
    /// <summary>Los proveedores de registro escriben al momento; queda esperar a la consola.</summary>
    public static Task FlushAsync(this ILogger logger) => Console.Out.FlushAsync();
}
