/*
 * Runs read-only Dapper queries against the IBC database for the kardex report. Each public method
 * opens and disposes its own connection through Create and runs the queries of
 * KardexReportesDatos. It then returns the mapped rows or passes them to ReglasKardexReportes for
 * in-memory work. Movements and the analysis each read a balance figure on the same connection
 * after the main query. Warehouses are narrowed to the branch set that SucursalesAsync returns, so
 * callers obtain that set first.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Controllers;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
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

        /// <summary>Almacén del kardex dentro de las sucursales del usuario (<see cref="ReglasKardexReportes.ResolverAlmacen"/>).</summary>
        public static ResolucionAlmacenKardex ResolverAlmacen(IReadOnlySet<int>? sucursales, long? almacen) => ReglasKardexReportes.ResolverAlmacen(sucursales, almacen);

        /// <summary>Sucursales mapeadas al usuario.</summary>
        public Task<HashSet<int>> SucursalesAsync(ClaimsPrincipal usuario)
        {
            return SucursalesAutorizadas.ObtenerAsync(usuario, conn, cache);
        }

        /// <summary>Autocompletado de productos.</summary>
        public async Task<List<ProductoLookupDto>> BuscarProductosAsync(string q, int max)
        {
            using var cn = Create();
            return await KardexReportesDatos.BuscarProductosAsync(cn, q, max < 1 ? 25 : max).ConfigureAwait(false);
        }

        /// <summary>Depositos filtrados por sucursales mapeadas.</summary>
        public async Task<List<AlmacenLookupDto>> AlmacenesAsync(IReadOnlySet<int> sucursales)
        {
            using var cn = Create();
            // All warehouses are loaded, then only those whose branch is in the given set are kept
            // in memory.
            var depositos = await KardexReportesDatos.AlmacenesAsync(cn).ConfigureAwait(false);
            return ReglasKardexReportes.FiltrarAlmacenes(depositos, sucursales);
        }

        /// <summary>Kardex detallado de un producto con stock acumulado.</summary>
        public async Task<MovimientosKardex> MovimientosAsync(long productoId, DateTime? from, DateTime? to, long? almacen)
        {
            var f = ReglasKardexReportes.Desde(from, DateTime.Today);
            var t = ReglasKardexReportes.HastaExclusivo(to);

            using var cn = Create();
            var filas = await KardexReportesDatos.MovimientosAsync(cn, productoId, f, t, almacen,
                ReglasKardexReportes.KARDEX_MAX_FILAS).ConfigureAwait(false);

            // Saldo al cierre del rango para calcular el stock acumulado de cada fila.
            var saldoAnterior = await KardexReportesDatos.SaldoHastaAsync(cn, productoId, t, almacen).ConfigureAwait(false);

            // Each row's running stock comes from the fetched rows combined with the balance read
            // just above.
            var lista = ReglasKardexReportes.AplicarSaldos(filas, saldoAnterior);

            return new MovimientosKardex(lista, !from.HasValue, lista.Count >= ReglasKardexReportes.KARDEX_MAX_FILAS);
        }

        /// <summary>Analisis de rotacion y stock del producto.</summary>
        public async Task<KardexAnalisisDto> AnalisisAsync(long productoId, int diasHistorial, long? almacen)
        {
            // Keeps the history window between 7 and 3650 days, so 3 becomes 7 and 5000 becomes
            // 3650.
            var dias = Math.Clamp(diasHistorial, 7, 3650);
            using var cn = Create();

            var lista = await KardexReportesDatos.FilasAnalisisAsync(cn, productoId, dias, almacen).ConfigureAwait(false);

            // Reuses the balance query with no cut-off date, and its result is passed on as the
            // current stock.
            var stockActual = await KardexReportesDatos.SaldoHastaAsync(cn, productoId, null, almacen).ConfigureAwait(false);
            // Both sums cover the last 30 days whatever diasHistorial is.
            var entradas30d = await KardexReportesDatos.PeriodoSumaAsync(cn, productoId, 30, true, almacen).ConfigureAwait(false);
            var salidas30d = await KardexReportesDatos.PeriodoSumaAsync(cn, productoId, 30, false, almacen).ConfigureAwait(false);

            // Today is passed in as the date the analysis measures against.
            return ReglasKardexReportes.Analizar(productoId, lista, dias, stockActual, entradas30d, salidas30d, DateTime.Today);
        }

        /// <summary>Top clientes por ventas/devoluciones de este producto.</summary>
        public async Task<List<TopClienteProductoDto>> ClientesAsync(long productoId, int dias, int top)
        {
            using var cn = Create();
            return await KardexReportesDatos.TopClientesProductoAsync(cn, productoId,
                ReglasKardexReportes.DiasClientes(dias), ReglasKardexReportes.TopClientes(top)).ConfigureAwait(false);
        }
    }
}
