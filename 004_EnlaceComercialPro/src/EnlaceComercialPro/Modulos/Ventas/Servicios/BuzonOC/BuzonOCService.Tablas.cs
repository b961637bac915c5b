/*
 * Names the search and audit pieces of BuzonOCService (_Board, .Auditar) use and that stood nowhere,
 * written from their calls: the repository they name (_repo) joined to BuzonOCDatos and
 * BuzonOCSeguimientoDatos, the order states they filter on, their log helper and the summary of an
 * entry's invoices (the .ConciliacionSeguimiento piece's Resumir).
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        private IConnectionStringAccessor _cfg => _cs;
        private static readonly RepoBuzon _repo = new();

        private static class EstadoPedido
        {
            public const string Pendiente = "Pendiente";
            public const string EnProceso = "EnProceso";
            public const string Completado = "Completado";
            public const string Incompleto = "Incompleto";
        }

        private sealed class RepoBuzon
        {
            public Task<int> ContarPedidosAsync(SqlConnection c, string? estado, DateTime? desde, DateTime? hasta, string texto, string like, int offset, int limit) =>
                BuzonOCDatos.BuscarTotalAsync(c, estado, desde, hasta, texto, like, offset, limit);

            public Task<IEnumerable<BuzonEntradaResumen>> ListarPedidosAsync(SqlConnection c, string? estado, DateTime? desde, DateTime? hasta, string texto, string like, int offset, int limit) =>
                BuzonOCDatos.BuscarPaginaAsync(c, estado, desde, hasta, texto, like, offset, limit);

            public Task<IEnumerable<BuzonFacturaSeguimiento>> ListarSeguimientosBatchAsync(SqlConnection c, IEnumerable<int> ids) =>
                BuzonOCSeguimientoDatos.FacturasDeEntradasAsync(c, ids.ToList(), false, false);
        }

        /// <summary>Registro de una búsqueda del buzón en la bitácora general (sin entrada).</summary>
        private Task AuditarAsync(SqlConnection c, string? detalle) =>
            AuditarAsync(c, 0, "Buscar", detalle, "sistema");

        private static void OC_LOG(ILogger log, Exception ex, string evento, params object?[] datos) =>
            log.LogWarning(ex, "Buzón OC {Evento} {Datos}", evento, string.Join(" ", datos));

        private static BuzonSeguimientoResumen NormalizarSeguimiento(IEnumerable<BuzonFacturaSeguimiento> facturas) => Resumir(facturas);
    }
}
