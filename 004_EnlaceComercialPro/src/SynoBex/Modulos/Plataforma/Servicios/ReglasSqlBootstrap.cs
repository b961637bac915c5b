/*
 * Decides who may view or rotate the portal's SQL credentials and on which instance. It also reads
 * the server, login and database out of a stored connection string for display. MotivoNoPuede and
 * InstanciaPermitida each report a refusal as a redirect path paired with one of the messages
 * below, or as null when the operation may go on. The instance comparison is left to a function
 * the caller supplies, so this class never opens a connection.
 */
using System;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del panel de setup SQL: quién puede ver/rotar las credenciales,
/// en qué instancia se permite escribir, y extraer servidor/login/base para mostrar.
/// Funciones puras (sin estado, sin I/O) para poder probarlas con tests unitarios.
/// </summary>
public static class ReglasSqlBootstrap
{
    public const string MsgSoloSuper = "Rotar la conexión SQL solo lo puede hacer un SuperAdmin o la cuenta maestra.";
    public const string MsgSoloLocal = "Esta operación solo se puede hacer desde el propio servidor (no por internet).";
    public const string MsgSinConexion = "No hay conexión SQL configurada para comparar.";
    public const string MsgOtraInstancia = "La instancia SQL debe ser la misma de la conexión actual del portal.";
    public const string MsgFaltaPassword = "saPassword requerido";
    public const string MsgSaOk = "Conexión con sa correcta.";
    public const string MsgSaFallo = "No se pudo conectar con esas credenciales (ver log del servidor).";

    /// <summary>
    /// ¿Por qué no puede operar? Orden de chequeo deliberado: primero el rol
    /// y luego el canal — la rotación toca credenciales SQL maestras y exige
    /// estar en el propio servidor.
    /// Null = autorizado.
    /// </summary>
    public static (string redirect, string error)? MotivoNoPuede(bool esSuperAdmin, string? usuario, bool peticionDirecta)
    {
        // The role is checked before the channel, so a non-privileged remote user is sent to the
        // status page, not to the setup screen.
        if (!esSuperAdmin && !string.Equals(usuario, ReglasSetup.MaestraLimpia, StringComparison.OrdinalIgnoreCase))
            return ("/sistema/estado", MsgSoloSuper);
        // A privileged request that is not direct is sent back to /setup-sql with MsgSoloLocal.
        if (!peticionDirecta) return ("/setup-sql", MsgSoloLocal);
        return null;
    }

    /// <summary>
    /// Valida una instancia pedida contra la actual. (null, actual) si viene vacía
    /// o es la misma instancia; (error, "") si no hay conexión actual o es otra
    /// instancia. Sin I/O (lo aporta el callback).
    /// </summary>
    public static ((string redirect, string error)? error, string instancia) InstanciaPermitida(
        string? pedida, string? actual, Func<string, string, bool> mismaInstancia)
    {
        // The missing-connection check comes first, so even an empty request fails when nothing is
        // configured; the instance returned is then "".
        if (string.IsNullOrWhiteSpace(actual))
            return (("/sistema/estado", MsgSinConexion), "");
        // A blank request means the current instance. It returns actual without calling
        // mismaInstancia.
        if (string.IsNullOrWhiteSpace(pedida)) return (null, actual);
        // mismaInstancia receives the requested and the current instance, in that order, and alone
        // decides whether they are equivalent.
        if (!mismaInstancia(pedida, actual))
            return (("/sistema/estado", MsgOtraInstancia), "");
        // On success the stored current instance is returned, not the requested spelling.
        return (null, actual);
    }

    /// <summary>Extrae el login de la cadena de conexión guardada (para mostrar en pantalla).</summary>
    public static string Login(string conn)
    {
        // Any parse error gives "" instead of an exception. A string with integrated security and
        // no User ID also gives "".
        try { return new SqlConnectionStringBuilder(conn).UserID; } catch { return ""; }
    }

    /// <summary>
    /// Same tolerant parsing as Login; the data source comes back as stored, including any instance
    /// suffix.
    /// </summary>
    public static string Servidor(string conn)
    {
        try { return new SqlConnectionStringBuilder(conn).DataSource; } catch { return ""; }
    }

    /// <summary>
    /// Same pattern; a string without Initial Catalog gives "".
    /// </summary>
    public static string BaseDatos(string conn)
    {
        try { return new SqlConnectionStringBuilder(conn).InitialCatalog; } catch { return ""; }
    }
}
