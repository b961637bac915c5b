/*
 * The reads of an employee's IMSS history (written from ExpedientesMovimientosImssController): the
 * movements of the downloaded IDSE batches and their files (statements in the compile-only IdseSql),
 * the captured constancias of Alta_Constancia_Encabezado, and the last IDSE batch download, which
 * IdseLotesTareas stores in INT_CONFIG.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class ExpedientesMovimientosImssConsultas
{
    public static Task<IEnumerable<MovimientoConstancia>> MovimientosConstanciasPorEmpleadoAsync(this SqlConnection db, string nss) =>
        db.QueryAsync<MovimientoConstancia>(IdseSql.LoteMovimientosPorNss, new { nss });

    public static async Task<bool> TieneConstanciasImssAsync(this SqlConnection db) =>
        await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.Alta_Constancia_Encabezado','U') IS NULL THEN 0 ELSE 1 END") == 1;

    public static Task<IEnumerable<dynamic>> ConstanciasImssPorEmpleadoAsync(this SqlConnection db, string nss) =>
        db.QueryAsync(@"SELECT ID_Empleado AS IdEmpleado, Clave AS Lote, CONVERT(date,Fecha_Registro) AS Fecha, Estatus
                          FROM dbo.Alta_Constancia_Encabezado
                         WHERE LTRIM(RTRIM(CL_SEGURO_SOCIAL))=@nss
                         ORDER BY Fecha_Registro DESC", new { nss });

    public static Task<string?> FechaUltimaActualizacionMovimientosImssAsync(this SqlConnection db) =>
        db.ExecuteScalarAsync<string?>("SELECT cfg_value FROM dbo.INT_CONFIG WHERE cfg_key=@c",
            new { c = IdseLotesTareas.ConfigClaveUltimoIntento });

    public static Task<(string? RutaConstancia, string? RutaLote, long Lote)> MovimientoConstanciaAsync(this SqlConnection db, int loteId) =>
        db.QueryFirstOrDefaultAsync<(string? RutaConstancia, string? RutaLote, long Lote)>(IdseSql.LoteConstancia, new { loteId });
}
