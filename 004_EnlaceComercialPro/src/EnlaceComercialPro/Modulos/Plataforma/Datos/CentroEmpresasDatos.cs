/*
 * Static helpers that each run one SQL Server query on a connection supplied by the caller and
 * turn the result into a plain value, set, dictionary or list. Most SQL text comes from
 * Consultas.Get fragments, and database, table and alias names are joined between those fragments
 * after bracket-quoting with Q. The few values passed as Dapper parameters are not quoted.
 * Existence or permission checks answer 1 for yes, so any other value or null counts as no. The
 * last method ends a session by building a KILL command from an integer formatted with the
 * invariant culture.
 */
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Consultas del "Centro de Empresas" — métricas y conexiones por empresa.
/// Los nombres de base/tabla se escapan con Q().
/// </summary>
public static class CentroEmpresasDatos
{
    /// <summary>
    /// Wraps the name in brackets and doubles every closing bracket, so "a]b" becomes "[a]]b]" and
    /// stays one identifier when joined into SQL text.
    /// </summary>
    public static string Q(string s)
        => $"[{s.Replace("]", "]]")}]";

    /// <summary>Edición registrada; "" si no hay.</summary>
    public static async Task<string> EdicionAsync(SqlConnection c)
    {
        // ExecuteScalarAsync gives null when there is no row or the value is NULL, and both become
        // the empty string.
        return (await c.ExecuteScalarAsync<string>(Consultas.Get("Ce_Edicion"))) ?? "";
    }

    /// <summary>Tamaño por tabla.</summary>
    public static async Task<Dictionary<string, decimal>> TamanosAsync(SqlConnection c)
    {
        var rows = await c.QueryAsync<(string Tabla, decimal MB)>(Consultas.Get("Ce_Tamanos"));

        // Keys are compared without case, so two table names that differ only in case would make
        // ToDictionary throw on the duplicate key.
        return rows.ToDictionary(x => x.Tabla, x => x.MB, StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>Tablas con journal habilitado en una BD concreta. Vacío si la BD no es accesible.</summary>
    public static async Task<HashSet<string>> JournalAsync(SqlConnection c, string db, string tabla)
    {
        // Any failure, whether in the check or in the read, returns an empty set. Callers
        // therefore cannot tell an inaccessible database from one with no matching tables.
        try
        {
            // Only a scalar of exactly 1 counts as accessible. Null or any other number means no.
            var ok = (await c.ExecuteScalarAsync<int?>(
                $"{Consultas.Get("Ce_SiExiste")}{Q(db)}{Consultas.Get("Ce_Separador")}{Q(tabla)}{Consultas.Get("Ce_DbAccesible")}")) == 1;

            if (!ok) return [];

            return (await c.QueryAsync<string>(
                    $"{Consultas.Get("Ce_Journal")}{Q(db)}{Consultas.Get("Ce_Separador")}{Q(tabla)}"))
                .ToHashSet(StringComparer.OrdinalIgnoreCase);
        }
        catch { return []; }
    }

    /// <summary>Empleados activos de la BD indicada.</summary>
    public static Task<int?> EmpleadosActivosAsync(SqlConnection c, string db)
        => c.ExecuteScalarAsync<int?>($"SELECT COUNT(*) FROM {Q(db)}{Consultas.Get("Ce_Empleados")}");

    /// <summary>¿La BD indicada tiene expedientes?</summary>
    public static async Task<bool> TieneExpedientesAsync(SqlConnection c, string db)
    {
        // The quoted database name sits between two fragments. A missing row gives null, which,
        // like any value other than 1, yields false.
        var has = await c.ExecuteScalarAsync<int?>($"{Consultas.Get("Ce_SiExiste")}{Q(db)}{Consultas.Get("Ce_TablaExpedientes")}");

        return has == 1;
    }

    /// <summary>Expedientes activos de la BD indicada.</summary>
    public static Task<int> ExpedientesActivosAsync(SqlConnection c, string db)
        => c.ExecuteScalarAsync<int>($"SELECT COUNT(*) FROM {Q(db)}{Consultas.Get("Ce_Expedientes")}");

    /// <summary>Tablas viejas detectadas en la BD de BriteVex y aún presentes en la BD del portal.</summary>
    public static Task<int> TablasViejasAsync(SqlConnection c, string dbBritevex, string basePortal)
    {
        // Three-part names reach both databases from the one connection. The query counts base
        // tables in dbBritevex whose TABLE_NAME also appears in basePortal's sys.tables.
        return c.ExecuteScalarAsync<int>($"""
            SELECT COUNT(*) FROM {Q(dbBritevex)}.INFORMATION_SCHEMA.TABLES t
            WHERE t.TABLE_TYPE='BASE TABLE'
              AND EXISTS(SELECT 1 FROM {Q(basePortal)}.sys.tables s WHERE s.name = t.TABLE_NAME)
        """);
    }

    /// <summary>
    /// Empresas existentes en Contabilidad (alias + razón social). Null si no hay contexto de Contabilidad.
    /// </summary>
    public static async Task<List<(string Alias, string Razon)>?> EmpresasContabilidadAsync(SqlConnection c)
    {
        var tiene = await c.ExecuteScalarAsync<int?>(Consultas.Get("Ce_Contexto"));

        // Returning null rather than an empty list keeps "no context" apart from "context with no
        // companies".
        if (tiene != 1)  
            return null;

        return (await c.QueryAsync<(string Alias, string Razon)>(Consultas.Get("Ce_EmpresasContA"))).ToList();
    }

    /// <summary>RFC de una empresa en la BD de Contabilidad (alias).</summary>
    public static async Task<string?> RfcContabilidadAsync(SqlConnection c, string alias)
    {
        // The alias is quoted with Q and placed between the start and end fragments of the query.
        var sql = $"{Consultas.Get("Ce_RfcContA")}{Q(alias)}{Consultas.Get("Ce_RfcContA_Fin")}";

        var rfc = await c.ExecuteScalarAsync<string>(sql);

        // Trims padding from the value. A missing RFC stays null.
        return rfc?.Trim();
    }

    /// <summary>Datos de una empresa específica de Contabilidad (razón + RFC). Por nombre de BD.</summary>
    public static Task<(string Razon, string Rfc)> EmpresaContabilidadAsync(SqlConnection c, string db)
        => c.QueryFirstOrDefaultAsync<(string Razon, string Rfc)>(Consultas.Get("Ce_EmpresaContC"), new { db });

    /// <summary>Usuarios activos en la BD del Portal.</summary>
    public static Task<int?> UsuariosActivosAsync(SqlConnection c)
        => c.ExecuteScalarAsync<int?>(Consultas.Get("Ce_UsuariosActivos"));

    /// <summary>Prospectos registrados.</summary>
    public static Task<int?> ProspectosAsync(SqlConnection c)
        => c.ExecuteScalarAsync<int?>(Consultas.Get("Ce_Prospectos"));

    /// <summary>True si la cuenta SQL actual puede ver sesiones vivas.</summary>
    public static async Task<bool> PuedeVerSesionesAsync(SqlConnection c)
    {
        var n = await c.ExecuteScalarAsync<int?>(Consultas.Get("Ce_PermVerSesiones"));
        return n == 1;
    }

    /// <summary>Sesiones abiertas contra la BD indicada.</summary>
    public static async Task<List<SesionSql>> SesionesAsync(SqlConnection c, string db)
    {
        // Unlike the methods that join quoted names into the SQL, db is sent as the Dapper
        // parameter @db.
        var rows = await c.QueryAsync<SesionSql>(Consultas.Get("Ce_Sesiones"), new { db });
        return rows.ToList();
    }

    /// <summary>KILL por session_id.</summary>
    public static Task CerrarSesionAsync(SqlConnection c, int sessionId)
        => c.ExecuteAsync("KILL " + sessionId.ToString(CultureInfo.InvariantCulture));
}
