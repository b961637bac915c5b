/*
 * Runs read-only queries for the social-security module against SQL Server through Dapper, on a
 * connection the caller opens and owns. ConMovimientosAsync and ConEmisionesAsync report whether
 * the movements table and the issued-notices table exist, so callers can check before reading
 * them. The other methods read import batches, issued disability notices with their storage
 * folders, module settings and the employer registration. Each method returns after one query and
 * keeps no state between calls.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Consultas de movimientos afiliatorios, lotes, incapacidades emitidas y configuracion
/// del modulo IMSS sobre SQL Server.
/// </summary>
public static class ImssDatos
{
    /// <summary>True si ya existe la tabla de movimientos IMSS.</summary>
    public static async Task<bool> ConMovimientosAsync(IDbConnection db)
    {
        // OBJECT_ID with type 'U' returns NULL unless a user table of that name exists, so the
        // CASE yields 0 or 1. The ?? 0 turns a null scalar into false.
        var n = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.MovimientosImss','U') IS NULL THEN 0 ELSE 1 END");
        return (n ?? 0) == 1;
    }

    public static Task<IEnumerable<dynamic>> CapturadosDeNssAsync(IDbConnection db, string nss)
        => db.QueryAsync(ProcedimientosAlmacenados.ImssCapturadosDeNss, new { nss = nss });

    /// <summary>
    /// MAX returns NULL when the batch table has no rows, so null means no batch has been loaded.
    /// </summary>
    public static Task<DateTime?> UltimaDescargaLotesAsync(IDbConnection db)
        => db.ExecuteScalarAsync<DateTime?>(
            "SELECT MAX(FechaCarga) FROM MovTotalesLoteImss");

    /// <summary>
    /// Columns map by position into the tuple. ISNULL makes a missing output size 0, and an unknown
    /// loteId returns the default tuple (null, null, 0).
    /// </summary>
    public static Task<(string? Entrada, string? Salida, long Tam)> ArchivosLoteAsync(IDbConnection db, int loteId)
        => db.QueryFirstOrDefaultAsync<(string?, string?, long)>(
            "SELECT RutaEntradaTmp, RutaSalidaTmp, ISNULL(TammArchSalida,0) AS Tam"
          + " FROM MovTotalesLoteImss WHERE LoteID = @loteId", new { loteId = loteId });

    public static async Task<bool> ConEmisionesAsync(IDbConnection db)
    {
        // Same existence test as ConMovimientosAsync, applied to IncapacidadesEmitidas.
        var n = await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.IncapacidadesEmitidas','U') IS NULL THEN 0 ELSE 1 END");
        return (n ?? 0) == 1;
    }

    /// <summary>
    /// Highest ID first, so the most recently inserted notice leads the list.
    /// </summary>
    public static Task<IEnumerable<(int ID, int Mensaje, string Nombre)>> EmisionesAsync(IDbConnection db)
        => db.QueryAsync<(int, int, string)>(
            "SELECT ID, Mensaje, Nombre FROM IncapacidadesEmitidas ORDER BY ID DESC");

    /// <summary>
    /// Returns null when no folder is recorded for that year and month.
    /// </summary>
    public static Task<string?> RutaEmisionAsync(IDbConnection db, int anio, int mes)
        => db.ExecuteScalarAsync<string?>(
            "SELECT ultimo_dir FROM directorio_incapacidades_comp WHERE ano=@anio AND mes=@mes",
            new { anio = anio, mes = mes });

    public static Task<IEnumerable<dynamic>> EmisionesListaAsync(IDbConnection db)
        => db.QueryAsync(ProcedimientosAlmacenados.ImssEmisionesLista);

    /// <summary>
    /// An unknown id yields the default tuple (null, null, 0, 0), not null.
    /// </summary>
    public static Task<(string? Nombre, string? Csv, int Mensaje, int TotalIncapacidades)> EmisionAsync(IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<(string?, string?, int, int)>(
            ProcedimientosAlmacenados.ImssEmisionObtenerPorId, new { id = id });

    public static Task<IEnumerable<dynamic>> LotesAsync(IDbConnection db)
        => db.QueryAsync(ProcedimientosAlmacenados.ImssLotesLista);

    public static Task<(string? Entrada, string? Salida, long Tam, string? F)> LoteAsync(IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<(string?, string?, long, string?)>(
            ProcedimientosAlmacenados.ImssLoteObtenerPorId, new { id = id });

    /// <summary>
    /// Varios valores de configuracion_modulos.configuracion en una sola query.
    /// </summary>
    public static Task<IEnumerable<(string Id, string Valor)>> ConfigValoresAsync(IDbConnection db, string[] claves)
        => db.QueryAsync<(string, string)>(
            "SELECT configuracion_id, configuracion FROM configuracion_modulos WHERE configuracion_id IN @c",
            new { c = claves });

    /// <summary>
    /// Single-key form of ConfigValoresAsync, which passes its array to Dapper, and Dapper expands
    /// it into one parameter per key for IN. That method omits keys that have no row. This one
    /// returns null for a missing key.
    /// </summary>
    public static Task<string?> ConfigValorAsync(IDbConnection db, string clave)
        => db.ExecuteScalarAsync<string?>(
            "SELECT configuracion FROM configuracion_modulos WHERE configuracion_id = @c",
            new { c = clave });

    /// <summary>
    /// Reads registroPatronal from one row of global, with no ORDER BY. Returns null when the table
    /// is empty.
    /// </summary>
    public static Task<string?> RegistroPatronalAsync(IDbConnection db)
        => db.ExecuteScalarAsync<string?>(
            "SELECT TOP 1 registroPatronal FROM global");
}
