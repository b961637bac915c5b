/*
 * Runs read-only Dapper queries against the IBC database for the kardex report. Each public method
 * opens and disposes its own connection through Create and runs SQL held in
 * KardexReportesConsultas. It then returns the mapped rows or passes them to KardexCalculo for
 * in-memory work. Movements and the analysis each read a balance figure on the same connection
 * after the main query. Warehouses are narrowed to the branch set that SucursalesAsync returns, so
 * callers obtain that set first.
 */
using Dapper;
using EnlaceComercialPro.Helpers;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Caching.Memory;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios
{
    /// <summary>
    /// Servicio de solo lectura sobre los datos IBC para el Reporte Kardex.
    /// </summary>
    public sealed class KardexReportesServicio
    {
        /// <summary>
        /// Source of the IBC connection string, read again on every Create call and also passed to
        /// the branch helper.
        /// </summary>
        private readonly IConnectionStringAccessor conn;
        private readonly IMemoryCache cache;
        public KardexReportesServicio(IConnectionStringAccessor conn, IMemoryCache cache)
        {
            this.conn = conn;
            this.cache = cache;
        }

        /// <summary>
        /// Throws before any connection exists when the string is null, empty or whitespace; the
        /// caller owns the returned connection, which every method here disposes with using.
        /// </summary>
        private SqlConnection Create()
        {
            var cs = conn.GetConexionIBC();
            if (string.IsNullOrWhiteSpace(cs)) throw new InvalidOperationException("Base de datos IBC no configurada.");
            return new SqlConnection(cs);
        }

        /// <summary>Sucursales mapeadas al usuario.</summary>
        public Task<HashSet<int>> SucursalesAsync(ClaimsPrincipal usuario)
        {
            return AutorizacionSucursalHelper.ObtenerSucursalesPermitidasAsync(usuario, conn, cache);
        }

        /// <summary>Autocompletado de productos.</summary>
        public async Task<List<ProductoLookupDto>> BuscarProductosAsync(string q, int max)
        {
            using var cn = Create();
            var lista = await cn.QueryAsync<ProductoLookupDto>(KardexReportesConsultas.BuscarProductosSql,
                new { q, max = max < 1 ? 25 : max }).ConfigureAwait(false);
            return lista.ToList();
        }

        /// <summary>Depositos filtrados por sucursales mapeadas.</summary>
        public async Task<List<AlmacenLookupDto>> AlmacenesAsync(IReadOnlySet<int> sucursales)
        {
            using var cn = Create();
            // All warehouses are loaded, then only those whose branch is in the given set are kept
            // in memory.
            var depositos = await ReportesConsultas.DepositosAsync(cn, KardexReportesConsultas.DepositosSql).ConfigureAwait(false);
            return ReportesConsultas.FiltrarPorSucursales(depositos, sucursales);
        }

        /// <summary>Kardex detallado de un producto con stock acumulado.</summary>
        public async Task<MovimientosKardex> MovimientosAsync(long productoId, DateTime? from, DateTime? to, long? almacen)
        {
            var f = ReportesFechaHelper.FechaDesdeInicio(from, DateTime.Today);
            var t = ReportesFechaHelper.FechaHasta(to);

            using var cn = Create();
            var filas = await cn.QueryAsync<KardexMovimientoDto>(KardexReportesConsultas.MovimientosSql, new
            {
                productoId,
                from = f,
                to = t,
                almacen,
                max = KardexReportesConsultas.RegistroLimitado,
            }).ConfigureAwait(false);

            // Saldo al cierre del rango para calcular el stock acumulado de cada fila.
            var saldoAnterior = await cn.ExecuteScalarAsync<decimal>(KardexReportesConsultas.SaldoAnteriorSql,
                new { productoId, antesDe = t, almacen }).ConfigureAwait(false);

            // Each row's running stock comes from the fetched rows combined with the balance read
            // just above.
            var lista = KardexCalculo.CalcularStockAcumulado(filas, saldoAnterior);

            return new MovimientosKardex(
                lista,
                from.HasValue ? f.ToString("dd/MM/yyyy") : KardexReportesConsultas.RegistroLimitado.ToString(),
                lista.Count >= KardexReportesConsultas.RegistroLimitado ? to.Value.ToString("dd/MM/yyyy") : f.ToString("dd/MM/yyyy"));
        }

        /// <summary>Analisis de rotacion y stock del producto.</summary>
        public async Task<KardexAnalisisDto> AnalisisAsync(long productoId, int diasHistorial, long? almacen)
        {
            // Keeps the history window between 7 and 3650 days, so 3 becomes 7 and 5000 becomes
            // 3650.
            var dias = Math.Clamp(diasHistorial, 7, 3650);
            using var cn = Create();

            var filas = await cn.QueryAsync<KardexFilaAnalisis>(KardexReportesConsultas.FilasAnalisisSql,
                new { productoId, dias, almacen }).ConfigureAwait(false);
            var lista = filas.ToList();

            // Reuses the balance query with no cut-off date, and its result is passed on as the
            // current stock.
            var stockActual = await cn.ExecuteScalarAsync<decimal>(KardexReportesConsultas.SaldoAnteriorSql,
                new { productoId, antesDe = (DateTime?)null, almacen }).ConfigureAwait(false);
            // Both sums cover a fixed 365 days whatever diasHistorial is; the true call feeds the
            // outflow total and the false call the inflow total.
            var salidasAnio = await KardexReportesConsultas.SumaMovimientosAsync(cn, productoId, 365, true, almacen).ConfigureAwait(false);
            var entradasAnio = await KardexReportesConsultas.SumaMovimientosAsync(cn, productoId, 365, false, almacen).ConfigureAwait(false);

            // Today is passed in as the date the analysis measures against.
            return KardexCalculo.CalcularAnalisis(productoId, lista, dias, stockActual, salidasAnio, entradasAnio, DateTime.Today);
        }

        /// <summary>Top clientes por ventas/devoluciones de este producto.</summary>
        public async Task<List<TopClienteProductoDto>> ClientesAsync(long productoId, int dias, int top)
        {
            using var cn = Create();
            var lista = await cn.QueryAsync<TopClienteProductoDto>(KardexReportesConsultas.TopClientesSql,
                new
                {
                    productoId,
                    dias = Math.Clamp(dias, KardexReportesConsultas.DiasSoportados.Min(), KardexReportesConsultas.DiasSoportados.Max()),
                    top = Math.Clamp(top, 1, KardexReportesConsultas.TopClientesMax),
                }).ConfigureAwait(false);
            return lista.ToList();
        }
    }
}
