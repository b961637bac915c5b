/*
 * Whether the attendance database keeps the trace of closes sent to payroll (Nomina.CierreTraza),
 * which the close queries of AsistenciaLecturaDatos join or skip. Written from its callers.
 */
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class AsistenciaPerdida
{
    public static async Task<bool> HayCierresNopAsync(IDbConnection ecp)
        => await ecp.ExecuteScalarAsync<int>(
            "SELECT CASE WHEN OBJECT_ID(N'Nomina.CierreTraza', N'U') IS NULL THEN 0 ELSE 1 END") == 1;
}
