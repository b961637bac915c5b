/*
 * Each method runs one parameterised statement or stored procedure against ECP_SoporteSesiones
 * through Dapper, on its own SqlConnection built from the given connection string and disposed on
 * return. No state is shared between calls, and the session id sid is the key for existence,
 * technician, closing and insertion.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class SoporteSesionesDatos
{
    /// <summary>
    /// COUNT(*) gives 0 rather than null for an unknown id, so a missing session yields false.
    /// </summary>
    public static async Task<bool> ExisteAsync(string cs, string sid)
    {
        const string sql = "SELECT COUNT(*) FROM ECP_SoporteSesiones WHERE Id=@Id";
        await using var db = new SqlConnection(cs);
        return await db.ExecuteScalarAsync<int>(sql, new { Id = sid }) > 0;
    }

    /// <summary>
    /// Null comes back both when no row has the id and when its Tecnico is NULL.
    /// </summary>
    public static async Task<string?> TecnicoAsync(string cs, string sid)
    {
        const string sql = "SELECT Tecnico FROM ECP_SoporteSesiones WHERE Id=@Id";
        await using var db = new SqlConnection(cs);
        return await db.QueryFirstOrDefaultAsync<string>(sql, new { Id = sid });
    }

    /// <summary>
    /// No result or row count is read here, so the outcome depends only on
    /// ECP_SoporteSesiones_SellarFin.
    /// </summary>
    public static async Task SellarFinAsync(string cs, string sid)
    {
        const string sql = "EXEC ECP_SoporteSesiones_SellarFin @Id";
        await using var db = new SqlConnection(cs);
        await db.ExecuteAsync(sql, new { Id = sid });
    }

    /// <summary>
    /// Rows are returned as Dapper dynamic rows typed object, with whatever columns the procedure
    /// yields.
    /// </summary>
    public static async Task<IEnumerable<object>> UltimasAsync(string cs, int dias)
    {
        const string sql = "EXEC ECP_SoporteSesiones_Ultimas @dias";
        await using var db = new SqlConnection(cs);
        return await db.QueryAsync<object>(sql, new { dias });
    }

    /// <summary>
    /// MaquinaId and Ip may be null and are sent as NULL parameters.
    /// </summary>
    public static async Task InsertarAsync(string cs, string sid, string tecnico, string modo,
        string? maquinaId, string maquinaNombre, bool consentimiento, string nota, string? ip)
    {
        const string sql =
            "EXEC ECP_SoporteSesiones_Ins @Id,@Tecnico,@Modo,@MaquinaId,@MaquinaNombre,@Consentimiento,@Nota,@Ip";
        await using var db = new SqlConnection(cs);
        await db.ExecuteAsync(sql, new {
            Id = sid, Tecnico = tecnico, Modo = modo, MaquinaId = maquinaId,
            MaquinaNombre = maquinaNombre, Consentimiento = consentimiento, Nota = nota, Ip = ip
        });
    }
}
