/*
 * The calculation reads ListaRayaController calls, written from its calls: a calculation's header,
 * its detail records (one per employee and concept, optionally limited to some departments), the
 * departments and whether D49 occurs, which are derived from the details, and the company name.
 * The statements themselves are NominaEngineSql's, whose text is not in the source.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public static class NominaEngineService
{
    public static Task<dynamic?> LeerCalculoAsync(SqlConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<dynamic?>(NominaEngineSql.Calculo, new { id });

    public static Task<IEnumerable<dynamic>> LeerDetallesAsync(SqlConnection db, int id, int[]? deptos) =>
        db.QueryAsync(NominaEngineSql.Detalles, new { id, deptos = deptos ?? Array.Empty<int>(), todos = deptos is not { Length: > 0 } });

    public static async Task<bool> TieneD49Async(SqlConnection db, int id) =>
        (await LeerDetallesAsync(db, id, null)).Any(r => ((string)r.TIPO_CONCEPTO).Trim().StartsWith('D') && (int)r.NUM_CONCEPTO == 49);

    public static async Task<List<object>> DepartamentosCalculoAsync(SqlConnection db, int id) =>
        (await LeerDetallesAsync(db, id, null))
            .GroupBy(r => Convert.ToInt32(r.NUM_DEPTO))
            .OrderBy(g => g.Key)
            .Select(g => (object)new { numero = g.Key, descripcion = (string?)g.First().DESCRIPCION_DEPTO ?? "" })
            .ToList();

    public static async Task<string> NombreEmpresaAsync(SqlConnection db) =>
        await db.ExecuteScalarAsync<string?>(NominaEngineSql.NombreEmpresa) ?? "";
}
