/*
 * What ExpedientesAppTrabajadorController asks of the worker-app permissions: the batch cap and the
 * feature switches (both AppTrabajadorService's), and the caller's work-centre scope. The scope's
 * statements are in PermisosAppSql, whose text is not in the source, so a caller who does not see
 * every worker is refused here.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class PermisosAppService
{
    public const int MaxLote = AppTrabajadorService.MaxLote;

    public static Task<Dictionary<string, bool>> ObtenerAsync(IDbConnection db) => AppTrabajadorService.FuncionesAsync(db);

    public static Task GuardarAsync(IDbConnection db, IDictionary<string, bool> valores) => AppTrabajadorService.GuardarFuncionesAsync(db, valores);

    public static async Task<bool> TieneFiltroCentroAsync(IDbConnection db, string permiso)
        => await db.ExecuteScalarAsync<int>(PermisosAppSql.TieneFiltroCentro, new { permiso }) > 0;

    public static async Task<HashSet<int>> CentroIdsPermitidosAsync(IDbConnection db, string usuario)
        => (await db.QueryAsync<int>(PermisosAppSql.CentroIdsPermitidos, new { usuario })).ToHashSet();
}
