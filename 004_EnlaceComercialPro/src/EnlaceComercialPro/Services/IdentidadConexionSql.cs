/*
 * Reads the login name and authentication mode straight from a SQL Server connection string,
 * returning empty or false whenever the string is null or cannot be parsed.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Identidad de quien abre la conexión, derivada de la cadena y de ningún otro sitio.
/// </summary>
public static class IdentidadConexionSql
{
    /// <summary>El UserID o Login de la cadena; cadena vacía si no se declara o no se puede leer.</summary>
    public static string Login(string? conn)
    {
        // Null becomes empty before parsing, and a malformed string makes the builder throw, so
        // the result is empty in both cases.
        try { return new SqlConnectionStringBuilder(conn ?? "").UserID ?? ""; }
        catch { return ""; }
    }

    /// <summary>Cierto si la cadena abre con la cuenta sa.</summary>
    public static bool EsSa(string? conn)
    {
        // The comparison is trimmed and case-insensitive, so " SA " counts, while a blank or
        // unreadable login never does.
        return string.Equals(Login(conn).Trim(), "sa", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>Cierto si la cadena abre por seguridad integrada.</summary>
    public static bool EsIntegrada(string? conn)
    {
        // A missing Integrated Security keyword reads as false; for example, "Integrated
        // Security=SSPI" reads as true.
        try { return new SqlConnectionStringBuilder(conn ?? "").IntegratedSecurity; }
        catch { return false; }
    }
}
