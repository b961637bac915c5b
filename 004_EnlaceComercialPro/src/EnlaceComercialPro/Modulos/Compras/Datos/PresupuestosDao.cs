/*
 * The budget panel's reads (`GET api/compras-flujo/presupuesto`, the PresupuestoConsulta piece), written from that caller and
 * joined to the module's budget data: the axis catalogue and the monthly budgets come from
 * ComprasPresupuestoDatos; consumption is summed over `Compra` as that class sums it (approved purchases,
 * IdEstatus = 4, by invoice date), here per axis id over the half-open period [desde, hasta).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras;

public sealed class PresupuestoEjeFila
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public string? Codigo { get; set; }
}

public static class PresupuestosDao
{
    public static async Task<List<PresupuestoEjeFila>> ListarCatalogoAsync(IDbConnection cn, string eje)
        => (await ComprasPresupuestoDatos.CatalogoEjeAsync(cn, eje))
            .Select(c => new PresupuestoEjeFila { Id = c.Id, Nombre = c.Nombre, Codigo = c.Detalle }).ToList();

    public static async Task<List<PresupuestoConsumoFila>> ListarConsumoAsync(IDbConnection cn, string eje, DateTime desde, DateTime hasta)
    {
        string col = eje == AlcancePresupuestoCompras.Sucursal ? "c.IdSucursal" : "c.IdUsuario";
        string sql = $@"
            SELECT ISNULL({col}, 0) AS IdEje, COUNT(1) AS NumOrdenes,
                   CAST(SUM(c.Total) AS DECIMAL(18,2)) AS Comprometido,
                   CAST(SUM(c.Total) AS DECIMAL(18,2)) AS Facturado
            FROM Compra c WITH (NOLOCK)
            WHERE c.Fecha >= @desde AND c.Fecha < @hasta AND c.IdEstatus = 4
            GROUP BY ISNULL({col}, 0);";
        return (await cn.QueryAsync<PresupuestoConsumoFila>(sql, new { desde, hasta }, commandTimeout: 90)).ToList();
    }

    public static Task<List<(int id, decimal monto, string? com, string? u, DateTime at)>> ListarPresupuestosAsync(
        IDbConnection cn, string eje, int anio, int mes)
        => ComprasPresupuestoDatos.PresupuestosMesAsync(cn, eje, anio, mes);
}
