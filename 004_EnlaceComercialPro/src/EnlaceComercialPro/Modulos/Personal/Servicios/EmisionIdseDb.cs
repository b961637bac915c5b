/*
 * The IDSE emissions tray (written from ValidadorSuaController and IdseTareas): the downloaded
 * emissions (statements in the compile-only IdseSql) and the IDSE keys of the INT_CONFIG table.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class EmisionIdseDb
{
    public static Task<IEnumerable<dynamic>> ListarAsync(SqlConnection db) => db.QueryAsync(IdseSql.EmisionesListar);

    /// <summary>
    /// Dapper's QueryFirstOrDefault gives the default tuple when no row matches, so a missing id
    /// comes back as null paths with Anio and Mes both 0.
    /// </summary>
    public static Task<(string? RutaArchivo, string? Registro, int Anio, int Mes)> ObtenerAsync(SqlConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(string? RutaArchivo, string? Registro, int Anio, int Mes)>(IdseSql.EmisionObtener, new { id });

    /// <summary>
    /// The int returned is the first column of the first row that IdseSql.EmisionGuardar selects.
    /// </summary>
    public static Task<int> GuardarAsync(SqlConnection db, EmisionIdseResultado e, string rutaArchivo, string usuario, string origen) =>
        db.ExecuteScalarAsync<int>(IdseSql.EmisionGuardar, new
        {
            e.RegistroPatronal, e.Anio, e.Mes, e.SaldoEma, e.SaldoEba, e.Error,
            RutaArchivo = rutaArchivo, Usuario = usuario, Origen = origen
        });

    /// <summary>
    /// Dapper expands the array into the IN list. Keys with no row are simply absent from the
    /// result, which is why IdseEmisionAutoService looks values up with GetValueOrDefault.
    /// </summary>
    public static async Task<List<(string, string?)>> LeerConfigAsync(SqlConnection db, string[] claves) =>
        (await db.QueryAsync<(string, string?)>(
            "SELECT cfg_key, cfg_value FROM dbo.INT_CONFIG WHERE cfg_key IN @c", new { c = claves })).ToList();

    public static Task GuardarConfigAsync(SqlConnection db, string clave, string valor) => IntConfig.GuardarAsync(db, clave, valor);
}
