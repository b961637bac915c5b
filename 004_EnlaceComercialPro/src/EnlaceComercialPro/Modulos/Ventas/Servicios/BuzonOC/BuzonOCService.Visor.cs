/*
 * Steps the list and full-detail pieces of BuzonOCService (.ListaYArchivos, .DetalleCompleto) call by name and that stood
 * nowhere, written from those calls as joins to what holds each step: BuzonOCDatos (list, header,
 * lines, PDF, closure), BuzonOCEnvioDatos (PO with its invoice), BuzonOCRevisionDatos (last and
 * agreed prices), BuzonOCSeguimientoDatos (line balances) and the other pieces' members (.BusquedaYEliminacion CFDI,
 * .FacturasCandidatas invoice follow-up, .SkuImpuestosExtraccion taxes and log, .ConciliacionSeguimiento summary).
 */
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        /// <summary>
        /// Prefix text for this service's log messages.
        /// </summary>
        private const string LOG_PLT = "Buzón OC: ";
        /// <summary>
        /// Returns the service itself, so calls written as _db.X reach this class's own members.
        /// </summary>
        private BuzonOCService _db => this;
        /// <summary>
        /// Another name for the same connection-string accessor _cs, as _cfg is.
        /// </summary>
        private IConnectionStringAccessor _conexionBdVisor => _cs;

        /// <summary>Las tablas del buzón las crea su instalador; aquí no hay DDL que correr.</summary>
        private static Task CrearTablasSiNoExistenAsync(SqlConnection c) => Task.CompletedTask;

        /// <summary>
        /// A null estado is forwarded as is to BuzonOCDatos.ListarAsync.
        /// </summary>
        private static Task<IEnumerable<BuzonEntradaResumen>> ObtenerListaInternoAsync(SqlConnection c, string? estado) =>
            BuzonOCDatos.ListarAsync(c, estado);

        /// <summary>
        /// Keeps only rows whose Viva flag is true, then maps Folio to FolioFactura and always sets
        /// Serie to null. For example, of two rows for one entry, one live and one not, only the
        /// live one is returned.
        /// </summary>
        private static async Task<IEnumerable<(int IdEntrante, long DocumentId, string? FolioFactura, string? Serie)>> ObtenerSeguimientosBulkAsync(SqlConnection c, IEnumerable<int> ids) =>
            (await ConsultarSeguimientoAsync(c, null, ids)).Where(f => f.Viva).Select(f => (f.IdEntrante, f.DocumentID, (string?)f.Folio, (string?)null));

        /// <summary>
        /// The ! operators only silence nullable warnings, so nulls from PdfAsync reach the caller
        /// unchanged.
        /// </summary>
        private static async Task<(byte[] contenido, string nombreArchivo)> ObtenerArchivoInternoAsync(SqlConnection c, int idEntrante)
        {
            var (data, nombre) = await BuzonOCDatos.PdfAsync(c, idEntrante);
            return (data!, nombre!);
        }

        /// <summary>
        /// Like ObtenerArchivoInternoAsync, but it fetches the PO tied to invoice documentId
        /// through BuzonOCEnvioDatos.
        /// </summary>
        private static async Task<(byte[] contenido, string nombreArchivo)> ObtenerArchivoDocumentoInternoAsync(SqlConnection c, int idEntrante, long documentId)
        {
            var (data, nombre) = await BuzonOCEnvioDatos.OcLigadaAFacturaAsync(c, idEntrante, documentId);
            return (data!, nombre!);
        }

        /// <summary>
        /// ArticleID becomes ProductID, UnitPrice becomes Precio and DocDate becomes FechaDoc;
        /// Folio is always null. excluirDoc is forwarded so the callee can leave that document out.
        /// </summary>
        private static async Task<IEnumerable<(long ProductID, decimal Precio, string? Folio, DateTime FechaDoc)>> ObtenerUltimoPrecioHistoricoPorProductoAsync(
            SqlConnection c, int companyId, long[] productIds, long? excluirDoc) =>
            (await BuzonOCRevisionDatos.UltimosPreciosAsync(c, companyId, productIds, excluirDoc))
                .Select(p => (p.ArticleID, p.UnitPrice, (string?)null, p.DocDate));

        /// <summary>
        /// Rows are returned as the callee yields them, one (ProductID, Precio) pair each.
        /// </summary>
        private static async Task<IEnumerable<(long ProductID, decimal Precio)>> ObtenerPreciosPactadosVigentesAsync(SqlConnection c, int companyId, long[] productIds) =>
            await BuzonOCRevisionDatos.PreciosPactadosAsync(c, companyId, productIds);

        // ---- detalle completo (.DetalleCompleto) ----
        private static Task MarcarOcLeidoHistoricoAsync(SqlConnection c, int idEntrante) =>
            c.ExecuteAsync(SqlEBOVisor.MarcarLeido, new { id = idEntrante });

        private static Task<BuzonEntradaDetalle?> ObtenerEntradaDetalleAsync(SqlConnection c, int idEntrante) => BuzonOCDatos.CabeceraAsync(c, idEntrante);

        private static Task<IEnumerable<BuzonLineaDetalle>> ObtenerLineasOcAsync(SqlConnection c, int idEntrante) => BuzonOCDatos.LineasAsync(c, idEntrante);

        /// <summary>
        /// ivaPct is not passed on. This and the next method both call AsignarPreciosPactadosAsync
        /// and differ only in the last argument: null here, the saved invoice id there.
        /// </summary>
        private static Task RellenarCostosUnitariosDesdeProductoAsync(SqlConnection c, int beid, List<BuzonLineaDetalle> lineas, decimal? ivaPct) =>
            AsignarPreciosPactadosAsync(lineas, c, beid, null);

        /// <summary>
        /// Passing idFactura lets the agreed-price fill take the already saved invoice into
        /// account, which the null in the method above does not.
        /// </summary>
        private static Task ActualizarCostosUnitariosDesdeOcGuardadaAsync(SqlConnection c, int beid, List<BuzonLineaDetalle> lineas, long? idFactura) =>
            AsignarPreciosPactadosAsync(lineas, c, beid, idFactura);

        private static Task<BuzonCfdi> CargarCfdiImportadoAsync(SqlConnection c, int beid) => ObtenerCfdiAsync(c, beid);

        /// <summary>
        /// Reorders the arguments to ListarOpcionesImpuestoAsync's (ivaPct, connection) order.
        /// </summary>
        private static Task<List<BuzonImpuestoOpcion>> CargarImpuestosSeleccionadosAsync(SqlConnection c, decimal? ivaPct) =>
            ListarOpcionesImpuestoAsync(ivaPct, c, null!);

        /// <summary>
        /// The same resolution RepoBuzonOC.SugerirImpuestoAsync performs, so the detail view and
        /// the suggestion pieces agree on the applied tax.
        /// </summary>
        private static Task<(int?, string?)> CargarImpuestoAplicadoOrigenAsync(SqlConnection c, int beid, List<BuzonImpuestoOpcion> opciones) =>
            ResolverImpuestoVigenteAsync(c, beid, null!, opciones);

        private static Task<List<BuzonBitacora>> CargarBitacoraAsync(SqlConnection c, int idEntrante) => ListarBitacoraEntranteAsync(c, idEntrante);

        /// <summary>
        /// Answers BuzonDisponibleAsync(c, null); it does not query the table named in the method's
        /// name.
        /// </summary>
        private static Task<bool> TablaBuzonCierresOcExisteAsync(SqlConnection c) => BuzonDisponibleAsync(c, null);

        /// <summary>
        /// Unpacks the closure record into a positional tuple in the order Exists, Estado, Usuario,
        /// Fecha, so callers read the elements by position.
        /// </summary>
        private static async Task<(bool, string?, string?, DateTime?)> CargarCierreOcAsync(SqlConnection c, int idEntrante)
        {
            var r = await BuzonOCDatos.CierreAsync(c, idEntrante);
            return (r.Exists, r.Estado, r.Usuario, r.Fecha);
        }

        /// <summary>
        /// Returns every follow-up row, including those that ObtenerSeguimientosBulkAsync drops
        /// because Viva is false.
        /// </summary>
        private static Task<List<BuzonFacturaSeguimiento>> ObtenerFacturasPorOrdenesAsync(SqlConnection c, IEnumerable<int> ids) =>
            ConsultarSeguimientoAsync(c, null, ids);

        /// <summary>
        /// Calls SaldoLineasAsync with false and no transaction, unlike
        /// RepoBuzonOC.ListarSaldoCompatibleAsync, which lets the caller choose both.
        /// </summary>
        private static Task<IEnumerable<BuzonSaldoLinea>> ObtenerSaldosPorLineasOcAsync(SqlConnection c, int idEntrante) =>
            BuzonOCSeguimientoDatos.SaldoLineasAsync(c, idEntrante, false);

        /// <summary>
        /// Holds the summary builder under the mapper name that the detail code calls.
        /// </summary>
        private static class BuzonOCMappers
        {
            /// <summary>
            /// Uses the same Resumir as NormalizarSeguimiento, so the detail view and the search
            /// board build identical summaries.
            /// </summary>
            public static BuzonSeguimientoResumen ConstruirSeguimiento(IEnumerable<BuzonFacturaSeguimiento> facturas) => Resumir(facturas);
        }
    }
}
