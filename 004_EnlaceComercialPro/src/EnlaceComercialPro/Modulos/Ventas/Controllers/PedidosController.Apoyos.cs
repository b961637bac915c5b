/*
 * Members of PedidosController that its pieces call and none declares, written from their callers.
 */
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    public partial class PedidosController
    {
        // The order detail checks its owner like every customer read of this controller.
        private bool TieneAccesoCliente(long clienteId) => ClientePermitido(clienteId);

        // Documents of the customer made from the same base after the source document, and the
        // quantity per product of one document (the line signature BuscarDocumentosConMismaFirmaAsync compares).
        private static Task<IEnumerable<long>> ObtenerDocumentosDerivadosAsync(SqlConnection db, long beid, int moduleId, long docBase, long sourceDocId)
            => PedidosBandejaDatos.DocsSinPedidoPosterioresAsync(db, beid, moduleId, docBase, sourceDocId);

        private static Task<IEnumerable<(long ProductID, decimal Cantidad)>> ObtenerFirmaLineasAsync(SqlConnection db, long documentId)
            => PedidosBandejaDatos.CantidadPorProductoAsync(db, documentId);

        // Capturing an order through the bridge (capturar-sdk): the order's own statements in
        // PedidosCrearSdkDatos, the invoice totals roll-up in PedidosFacturarDatos.
        private static Task<int> AdquirirCandadoAsync(SqlConnection db, string recurso)
            => PedidosCrearSdkDatos.CandadoSesionAsync(db, recurso);

        private static Task<int> LiberarCandadoAsync(SqlConnection db, string recurso)
            => PedidosCrearSdkDatos.LiberarCandadoSesionAsync(db, recurso);

        private static Task<dynamic?> LeerPedidoSdkAsync(SqlConnection db, int idPedido)
            => PedidosCrearSdkDatos.PedidoAsync(db, idPedido);

        private static Task<int> GuardarDocumentIdSdkAsync(SqlConnection db, int idPedido, long documentId)
            => PedidosCrearSdkDatos.RellenarDocPedidoAsync(db, idPedido, documentId);

        private static Task<long?> ObtenerDocumentIdPedidoAsync(SqlConnection db, int idPedido)
            => PedidosCrearSdkDatos.DocPedidoAsync(db, idPedido);

        private static Task<IEnumerable<(long DocumentId, string IdPortal)>> BuscarProductoPorCodigoAsync(SqlConnection db, string codigo, long idNumerico)
            => PedidosCrearSdkDatos.CandidatosProductoAsync(db, codigo, idNumerico);

        private static Task<(string? Intento, long? Doc, int? Exito)> LeerIntentoAsync(SqlConnection db, int idPedido)
            => PedidosCrearSdkDatos.IntentoAsync(db, idPedido);

        private static Task<int> VincularDocumentoRecuperadoAsync(SqlConnection db, int idPedido, long documentId)
            => PedidosCrearSdkDatos.AdoptarDocumentoAsync(db, idPedido, documentId);

        private static Task<int> RegistrarIntentoAsync(SqlConnection db, int idPedido, int moduleId)
            => PedidosCrearSdkDatos.MarcarIntentoAsync(db, idPedido, moduleId);

        private static Task<int> MarcarPedidoCapturadoAsync(SqlConnection db, int idPedido, long documentId, bool limpiarIntento)
            => PedidosCrearSdkDatos.LigarDocumentoAsync(db, idPedido, documentId, limpiarIntento);

        private static Task<int> GuardarOrdenCompraAsync(SqlConnection db, int idPedido, string ordenCompra)
            => PedidosCrearSdkDatos.GuardarOrdenCompraAsync(db, idPedido, ordenCompra);

        private static Task<int> RollupTotalesFacturaAsync(SqlConnection db, long documentId)
            => PedidosFacturarDatos.RollupTotalesAsync(db, documentId);

        // The ERP module of orders as configured; 0 when none is set.
        private static async Task<int> ModuloPedidoAsync(SqlConnection db)
            => await PedidosCrearSdkDatos.ModuloTipoPedidoAsync(db) ?? 0;

        // A module may capture orders when the configured list of SDK modules names it (any run of
        // digits counts as an id) and it has at least one order document type.
        private static async Task<string?> ValidarModuloPedidoSdkAsync(SqlConnection db, int moduleId)
        {
            if (moduleId <= 0) return "Indique el módulo del pedido.";
            var permitidos = new HashSet<int>();
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(await PedidosCrearSdkDatos.ModulosSdkPermitidosAsync(db) ?? "", @"\d+"))
                if (int.TryParse(m.Value, NumberStyles.None, CultureInfo.InvariantCulture, out var id)) permitidos.Add(id);
            if (!permitidos.Contains(moduleId))
                return "El módulo " + moduleId + " no está habilitado para capturar pedidos.";
            return await PedidosCrearSdkDatos.TiposPedidoDelModuloAsync(db, moduleId) > 0
                ? null
                : "El módulo " + moduleId + " no tiene un tipo de documento de pedido.";
        }

        // A short fingerprint of the connection string, so cached replies of one company are not
        // served to another.
        private static string HuellaConexion(string? connectionString)
            => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(connectionString ?? ""))).Substring(0, 16);

        // The document already linked to the order in its stored text, when it is the customer's and
        // no other order holds it; 0 otherwise.
        private Task<long> DocumentIdSdkLegacyValidoAsync(SqlConnection db, int idPedido, string? texto, long clienteId)
            => ResolverDocumentoVinculadoAsync(db, idPedido, clienteId, texto);

        // Earlier documents of the customer made from the same base whose lines match the order's
        // quantities per product.
        private static Task<List<long>> BuscarDocsHuerfanosAsync(SqlConnection db, long clienteId, int moduleId, long docBase,
            IReadOnlyDictionary<long, decimal> cantidadesPorProducto, long sourceDocId)
            => BuscarDocumentosConMismaFirmaAsync(db, cantidadesPorProducto, clienteId, moduleId, docBase, sourceDocId);
    }
}
