/*
 * Builds the trucking dashboard over one database connection. A stored procedure returns trip
 * counts per state, and the totals and the planned, on-road and closed figures are derived from
 * them. A second procedure supplies pending invoicing. Plain queries count active and on-road
 * trucks and drivers and total this month's trips, revenue and cost. The result is filled step by
 * step, so a failure keeps the values already set and leaves the rest at their defaults.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService : ITmsService
{
    public async Task<TmsDashboard> GetDashboardAsync()
    {
        // Created outside the try so the partial dashboard can still be returned after an error.
        var d = new TmsDashboard();
        try
        {
            await using var conn = new Microsoft.Data.SqlClient.SqlConnection(Conn);
            var porEstado = await conn.CacheSegundosAsync(120).QueryAsync<TmsEstadoConteo>("Tms_DashboardKpis", commandType: CommandType.StoredProcedure);
            d.PorEstado = porEstado.OrderByDescending(x => x.N).ToList();
            d.TotalViajes = porEstado.Sum(x => x.N);
            d.Proyectados = porEstado.Where(x => x.Estado.Equals("Proyectado", StringComparison.OrdinalIgnoreCase)).Sum(x => x.N);
            // 'EnRuta' = viaje en curso. 'Cumplido' = operacion completa (camion descargado) esperando
            // CartaPorte/comprobante: cuenta como CERRADO (ciclo terminado), no como en curso; la factura queda pendiente
            // y se mide aparte (PorFacturar).
            d.EnCurso = porEstado.Where(x => x.Estado.Equals("EnRuta", StringComparison.OrdinalIgnoreCase)).Sum(x => x.N);
            // Closed is the remainder, so every state other than Proyectado and EnRuta counts
            // here, including Cumplido; e.g. 50 total, 10 planned, 15 on road gives 25 closed.
            d.Cerrados = d.TotalViajes - d.Proyectados - d.EnCurso;
            try
            {
                // A failure here leaves both invoicing fields at their defaults and the rest of
                // the dashboard continues.
                var fin = await conn.CacheSegundosAsync(120).QueryFirstOrDefaultAsync("Tms_DashboardFinanzas", commandType: CommandType.StoredProcedure);
                if (fin != null)
                {
                    d.PorFacturar = Convert.ToInt32(fin.PorFacturar);
                    d.MontoPorFacturar = Convert.ToDecimal(fin.MontoPorFacturar);
                }
            }
            catch { /* el SP puede no estar desplegado en todos los entornos */ }
            d.UnidadesTotal = await conn.CacheSegundosAsync(120).ExecuteScalarAsync<int>("SELECT COUNT(*) FROM Tms_Unidad WHERE Activo=1");
            d.OperadoresTotal = await conn.CacheSegundosAsync(120).ExecuteScalarAsync<int>("SELECT COUNT(*) FROM Tms_Operador WHERE Activo=1");
            // These read the trip's own Estado column, not the state history the monthly query
            // uses.
            d.UnidadesEnRuta = await conn.CacheSegundosAsync(120).ExecuteScalarAsync<int>("SELECT COUNT(DISTINCT unidadId) FROM Tms_Viaje WHERE Estado IN ('EnRuta')");
            d.OperadoresEnRuta = await conn.CacheSegundosAsync(120).ExecuteScalarAsync<int>("SELECT COUNT(DISTINCT operadorId) FROM Tms_Viaje WHERE Estado IN ('EnRuta')");

            // Half-open month window: on any day of a month, ini is the 1st and fin2 the 1st of
            // the next month.
            var ini = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            var fin2 = ini.AddMonths(1);
            // Each trip's latest history state decides cancellation, falling back to v.Estado when
            // it has no history.
            var mes = await conn.CacheSegundosAsync(120).QueryFirstOrDefaultAsync(
                "SELECT COUNT(*) Viajes, ISNULL(SUM(v.costo),0) Costo, ISNULL(SUM(v.ingreso),0) Ingreso FROM dbo.Tms_Viaje v OUTER APPLY (SELECT TOP(1) Estado FROM dbo.Tms_ViajeEstado ve WHERE ve.viajeId=v.viajeId ORDER BY ISNULL(ve.fechaEstadoUTC, ve.creadoUTC) DESC, ve.viajeEstadoId DESC) ult WHERE COALESCE(ult.Estado, v.Estado) COLLATE DATABASE_DEFAULT <> N'Cancelado' AND v.fechaSalidaProgramadaUTC >= @ini AND v.fechaSalidaProgramadaUTC < @fin2;",
                new { ini, fin2 });
            if (mes != null)
            {
                d.ViajesMes = Convert.ToInt32(mes.Viajes);
                d.IngresoMes = Convert.ToDecimal(mes.Ingreso);
                // Profit is revenue minus cost, e.g. 100000 - 70000 = 30000.
                d.UtilidadMes = Convert.ToDecimal(mes.Ingreso) - Convert.ToDecimal(mes.Costo);
            }
        }
        catch (Exception ex) { _logger.LogError(ex, "DASH TMS"); }
        return d;
    }
}
