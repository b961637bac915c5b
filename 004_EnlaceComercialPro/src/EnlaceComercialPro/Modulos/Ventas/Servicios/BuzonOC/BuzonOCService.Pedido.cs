/*
 * Steps the delete and order-from-PO pieces of BuzonOCService (.MoverCarpeta, .CrearPedidoDesdeOc) call by name and that stood
 * nowhere, written from those calls: .MoverCarpeta is the delete flow of BuzonOCDatos (transaction lock, the
 * entry read for deletion, the three deletes and the audit line); .CrearPedidoDesdeOc's order steps resolve the
 * customer through BuzonOCDatos and run the rest over the compile-only holder SqlEBOPedido.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>Marca de las notas de envío dentro de las observaciones de un renglón.</summary>
    internal static class BuzonLineFormatter
    {
        public const string NotaEnvioToken = "ENVIO:";
    }

    public partial class BuzonOCService
    {
        private IConnectionStringAccessor _configuracion => _cs;
        private IConnectionStringAccessor _inventario => _cs;

        // ---- .MoverCarpeta ----
        private static Task<int> AdquirirBloqueoAsync(SqlConnection c, SqlTransaction tx, string recurso) =>
            BuzonOCDatos.CandadoFacturaTxAsync(c, tx, recurso);

        private static Task<dynamic?> ObtenerEstadoAsync(SqlConnection c, SqlTransaction tx, int idEntrante) =>
            BuzonOCDatos.EntradaParaEliminarAsync(c, tx, idEntrante);

        private static Task<List<BuzonFacturaSeguimiento>> ObtenerSeguimientoFacturasAsync(SqlConnection c, IEnumerable<int> ids, SqlTransaction tx) =>
            ConsultarSeguimientoAsync(c, tx, ids);

        private static Task<int> ActualizarEntranteAsync(SqlConnection c, SqlTransaction tx, int idEntrante) =>
            BuzonOCDatos.LimpiarDuplicadosAsync(c, tx, idEntrante);

        private static Task<int> ActualizarSeguimientoAsync(SqlConnection c, SqlTransaction tx, int idEntrante) =>
            BuzonOCDatos.BorrarBitacoraAsync(c, tx, idEntrante);

        private static Task<int> ActualizarPartidasAsync(SqlConnection c, SqlTransaction tx, int idEntrante) =>
            BuzonOCDatos.BorrarEntradaAsync(c, tx, idEntrante);

        private static Task<int> RegistrarBitacoraAsync(SqlConnection c, string usuario, string detalle) =>
            BuzonOCDatos.AuditoriaEliminarAsync(c, usuario, detalle);

        // ---- .CrearPedidoDesdeOc ----
        private static Task<(string? Cve, string? Rfc, int? OrdenId, string? Detalles)> LeerXmlHeaderAsync(SqlConnection c, SqlTransaction tx, int idEntrante) =>
            c.QueryFirstOrDefaultAsync<(string?, string?, int?, string?)>(SqlEBOPedido.XmlHeader, new { id = idEntrante }, tx);

        private static Task<int?> AR_ResolverClienteIdDesdeRfcAsync(SqlConnection c, SqlTransaction tx, string rfc) =>
            BuzonOCDatos.ClienteNoPropioPorRfcAsync(c, tx, rfc);

        private static Task<int> AR_CrearPedidoDesdeOCAsync(SqlConnection c, SqlTransaction tx, int? clienteId, string? observaciones, string? usuario, int idEntrante) =>
            c.ExecuteScalarAsync<int>(SqlEBOPedido.CrearPedido, new { clienteId, obs = observaciones, u = usuario, id = idEntrante }, tx);
    }
}
