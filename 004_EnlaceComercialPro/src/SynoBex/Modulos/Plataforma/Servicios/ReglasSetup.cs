/*
 * Builds and checks the values of the first-run database setup without touching the database or
 * the network. It covers the connection string from the step-two form dictionary, plain-language
 * messages for a failed connection or failed table creation, a suggested instance name, phone
 * normalization and validation of the admin data. CadenaConexion hands the auth choice to
 * UsaWindowsAuth, so both agree on what counts as Windows auth. FalloDbUp decides from the
 * migration log lines whether creation failed, and MensajeFalloTablas reads the same lines to
 * explain why.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del wizard de setup: cadenas de conexión, detección de fallo,
/// nombre de instancia y validaciones del paso 5. Sin I/O para poder probarse
/// con tests unitarios.
/// </summary>
public static class ReglasSetup
{
    public const string ValorLimpia = "__LIMPIA__";
    /// <summary>
    /// ReglasSistemaEstado and ReglasSqlBootstrap compare user names to this account,
    /// case-insensitively, and grant it the same rights as a SuperAdmin.
    /// </summary>
    public const string MaestraLimpia = "EnlaceMaster";
    public const string UsuarioAdmin = "admin";

    /// <summary>
    /// .well-known/security.txt (RFC 9116). Contact/Expires van en forma absoluta
    /// (la spec obliga a URI absolutos).
    /// </summary>
    public const string SecurityTxt =
        "Contact: mailto:security@synobex.example\n" +
        "Expires: 2027-05-16T00:00:00.000Z\n" +
        "Preferred-Languages: es, en\n" +
        "Canonical: https://synobex.example/.well-known/security.txt\n" +
        "Policy: https://synobex.example/security\n";

    public const string ContrasenasDistintas = "Las contraseñas del administrador no coinciden.";

    /// <summary>Construye la cadena de conexión a <paramref name="database"/> a partir del paso 2.</summary>
    public static string CadenaConexion(IReadOnlyDictionary<string, string> data, string database = "master")
    {
        // A missing dbServer key gives an empty data source, not an exception. The three-second
        // timeout, instead of the client's default of 15, keeps a wrong server from stalling the
        // setup step.
        var b = new SqlConnectionStringBuilder
        {
            DataSource = data.TryGetValue("dbServer", out var s) ? s : "",
            InitialCatalog = database,
            TrustServerCertificate = true,
            ConnectTimeout = 3
        };
        // Integrated security and SQL login exclude each other: with Windows auth, any dbUser or
        // dbPassword in the dictionary is ignored.
        if (UsaWindowsAuth(data))
            b.IntegratedSecurity = true;
        else
        {
            // A missing key becomes an empty string, so the connection attempt fails at login
            // instead of failing here.
            b.UserID = data.TryGetValue("dbUser", out var u) ? u : "";
            b.Password = data.TryGetValue("dbPassword", out var p) ? p : "";
        }
        // The builder quotes values as needed, so a password containing ';' stays a single value.
        return b.ConnectionString;
    }

    /// <summary>"windows" → integrated security; cualquier otro valor o auth ausente → usuario/contraseña.</summary>
    public static bool UsaWindowsAuth(IReadOnlyDictionary<string, string> data)
        => data.TryGetValue("dbAuth", out var a)
           && string.Equals(a, "windows", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// MensajeFalloConexion appends this only when the SQL error text contains "network",
    /// "instance" or "certificate". The match is case-sensitive, so "Network" alone does not add
    /// it.
    /// </summary>
    public const string PistaInstancia =
        " — Revisa el nombre del servidor: si SQL Server es una instancia con nombre, " +
        "escríbela completa (p. ej. .\\ZENLELIO o 192.168.1.10\\ZENLELIO); con solo la IP o " +
        "«localhost» se busca la instancia predeterminada.";

    /// <summary>Mensaje amable de un fallo de conexión (la pista de instancia solo si el error lo sugiere).</summary>
    public static string MensajeFalloConexion(string errorSql)
        => "No se pudo conectar con esos datos: " + errorSql +
           (errorSql.Contains("network")
            || errorSql.Contains("instance")
            || errorSql.Contains("certificate")
               ? PistaInstancia : "");

    /// <summary>Nombre de instancia sugerido por el instalador: "-" = predeterminada.</summary>
    public static string NombreInstancia(string? instancia)
        => string.Equals(instancia, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase) ? "-" : ".\\" + instancia;

    /// <summary>Deja solo el número, sin prefijo país 52/521.</summary>
    public static string NormalizarCelular(string? tel)
    {
        // Keeps only digits, so spaces, dashes, parentheses and a leading '+' disappear; null
        // becomes an empty string.
        var d = new string((tel ?? "").Where(char.IsDigit).ToArray());
        // A 13-digit value starting with 521 loses those three digits, e.g. 5211234567890 becomes
        // 1234567890.
        if (d.Length == 13 && d.StartsWith("521")) return d[3..];
        // Because the 13-digit rule runs first, a 521 number is never cut to 11 digits here. A
        // 12-digit value such as 521234567890 becomes 1234567890.
        if (d.Length == 12 && d.StartsWith("52")) return d[2..];
        // Any other length comes back unchanged, leaving the caller's length check, such as
        // ErrorDatosAdmin's rule of 10, to reject it.
        return d;
    }

    /// <summary>
    /// Valida los datos del admin. Devuelve el mensaje de error o null si están bien.
    /// </summary>
    public static string? ErrorDatosAdmin(string nombre, string email, string celular)
    {
        // Lengths count the characters of the string as passed, without trimming, so surrounding
        // spaces count toward the 3-40 range.
        if (nombre.Length < 3 || nombre.Length > 40) return "Nombre completo inválido (3-40 caracteres).";
        // The only shape check is an '@' anywhere, so "a@" passes as long as it has at most 100
        // characters.
        if (email.Length > 100 || !email.Contains('@')) return "Email inválido.";
        // Only the length is checked, not that the characters are digits. Passing
        // NormalizarCelular's result first is what guarantees digits.
        if (celular.Length != 10) return "El celular debe tener 10 dígitos.";
        return null;
    }

    /// <summary>True si el log de dbup indica que las tablas/objetos no se pudieron crear.</summary>
    public static bool FalloDbUp(IEnumerable<string> logs)
        => logs.Any(l => l != null && (l.StartsWith("❌ Error en") || l.StartsWith("❌ Instalación cancelada")));

    /// <summary>Mensaje para el fallo de tablas, con explicación de permisos si aplica (el caso de "Done." + archivo omitido).</summary>
    public static string MensajeFalloTablas(IEnumerable<string> logs, bool windowsAuth, bool limpia)
    {
        // With no informational line in the log, the database itself is taken as never created.
        // The message then names the clean or the master database according to limpia.
        if (!logs.Any(l => l != null && l.Contains("ℹ️", StringComparison.OrdinalIgnoreCase)))
            return "No se pudieron crear las tablas: " + (limpia ? "la base de datos limpia no se creó." : "la base maestra no se creó.");
        // The database exists; under SQL login the message points at the credentials.
        if (!windowsAuth) return "No se pudieron crear las tablas: revisa el usuario y contraseña de SQL.";
        // Windows auth with an existing database: the message blames the current Windows user's
        // rights inside that database.
        return "La base se creó, pero el usuario actual de Windows no tiene permiso dentro de ella para converger las tablas. Abre una sesión con un usuario con permisos o ajusta los permisos de la base.";
    }

    /// <summary>Texto legible del estado del registro del administrador.</summary>
    public static string TextoEstadoAdmin(string? estado)
        => estado switch
        {
            "EN_REVISION" => "Enviado a revisión — confirmaremos por correo.",
            "APROBADO" => "Cuenta aprobada y activa.",
            var e => "Estado: " + e + "."
        };
}
