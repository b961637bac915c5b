/*
 * Reads and writes attendance settings stored as Clave/Valor rows in ECP_AsistConfig, using Dapper
 * on a connection the caller supplies. The readers return dictionaries keyed by Clave and assume
 * the table exists, which ExisteAsync can check first. Every write runs one shared upsert
 * statement, either once or once per pair, optionally inside the caller's transaction.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Parámetros relevantes para Asistencia (venta, tolerancia, etc.),
/// almacenados en ECP_AsistConfig (clave/valor).
/// </summary>
public static class AsistConfigDatos
{
    /// <summary>¿Existe la tabla?</summary>
    public static async Task<bool> ExisteAsync(IDbConnection db, IDbTransaction? tx = null)
    {
        // ExecuteScalar yields null when no row matches, so a missing table gives false rather
        // than an error.
        var n = await db.ExecuteScalarAsync<int?>(
            "SELECT 1 FROM sys.tables WHERE name = 'ECP_AsistConfig'", transaction: tx);
        return n == 1;
    }

    /// <summary>Todas las claves → dict (sin filtrar).</summary>
    public static async Task<Dictionary<string, string>> TodasAsync(IDbConnection db)
    {
        var filas = await db.QueryAsync<(string Clave, string Valor)>(
            "SELECT Clave, Valor FROM ECP_AsistConfig");
        // ToDictionary throws if two rows share a Clave.
        return filas.ToDictionary(x => x.Clave, x => x.Valor);
    }

    /// <summary>Para un subconjunto: devuelve un dict solo con las que existen en BD.</summary>
    public static async Task<Dictionary<string, string>> LeerAsync(IDbConnection db, params string[] claves)
    {
        // Dapper expands the array into an IN list, and keys with no row are simply absent from
        // the result.
        var filas = await db.QueryAsync<(string Clave, string Valor)>(
            "SELECT Clave, Valor FROM ECP_AsistConfig WHERE Clave IN @claves",
            new { claves });
        return filas.ToDictionary(x => x.Clave, x => x.Valor);
    }

    /// <summary>Lee por prefijo.</summary>
    public static async Task<Dictionary<string, string>> LeerPrefijoAsync(IDbConnection db, string prefijo)
    {
        var filas = await db.QueryAsync<(string Clave, string Valor)>(
            "SELECT Clave, Valor FROM ECP_AsistConfig WHERE Clave LIKE @pat",
            new { pat = prefijo.Replace("[", "[[]").Replace("_", "[_]").Replace("%", "[%]") + "%" });
        return filas.ToDictionary(x => x.Clave, x => x.Valor);
    }

    /// <summary>
    /// Returns null when the key has no row.
    /// </summary>
    public static Task<string?> ValorAsync(IDbConnection db, string clave) =>
        db.ExecuteScalarAsync<string?>(
            "SELECT Valor FROM ECP_AsistConfig WHERE Clave = @clave",
            new { clave });

    /// <summary>
    /// Updates the row when the key exists and inserts it otherwise.
    /// </summary>
    private const string GuardarSql = "IF EXISTS (SELECT 1 FROM ECP_AsistConfig WHERE Clave = @k) UPDATE ECP_AsistConfig SET Valor = @v WHERE Clave = @k ELSE INSERT INTO ECP_AsistConfig (Clave, Valor) VALUES (@k, @v)";

    /// <summary>UPSERT (insert-or-update).</summary>
    public static Task GuardarAsync(IDbConnection db, string clave, string valor, IDbTransaction? tx = null) =>
        db.ExecuteAsync(new CommandDefinition(
            GuardarSql,
            new { k = clave, v = valor }, tx));

    /// <summary>UPSERT en lote (misma transacción opcional).</summary>
    public static async Task GuardarAsync(IDbConnection db,
        IEnumerable<KeyValuePair<string, string>> valores, IDbTransaction? tx = null)
    {
        // Runs one command per pair in enumeration order. Without tx, each write commits on its
        // own, so a failure partway leaves the earlier pairs saved.
        foreach (var kv in valores)
            await db.ExecuteAsync(new CommandDefinition(
                GuardarSql,
                new { k = kv.Key, v = kv.Value }, tx));
    }
}
