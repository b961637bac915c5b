/*
 * Members of PedidosController that its pieces call and none declares, written from their callers.
 */
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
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
            // Company-scoped access of staff: a UserEmpresaId claim, where the user has one, lists the
        // companies it may act for (as the system settings check it); administrators and staff
        // without the claim may act for any. External customers never pass.
        private bool TieneAccesoEmpresa(long idEmpresa)
        {
            if (!EsInterno()) return false;
            if (User.IsInRole("Administrador") || User.IsInRole("Admin")) return true;
            var permitidas = User.FindFirst("UserEmpresaId")?.Value;
            if (string.IsNullOrWhiteSpace(permitidas)) return true;
            return permitidas.Split(',').Any(x => x.Trim() == idEmpresa.ToString(CultureInfo.InvariantCulture));
        }

        // A sub-company or "societe" of the group is checked like a company.
        private bool PuedeAccederSubempresa(long idSubempresa) => TieneAccesoEmpresa(idSubempresa);

        private bool PuedeAccederSociete(long idSociete) => TieneAccesoEmpresa(idSociete);

        // An order assigned to an employee is open to staff only.
        private bool PuedeAccederPedido(int idEmpleadoAsignado) => EsInterno();

        private bool PuedeAccederCliente(int clienteId) => ClientePermitido(clienteId);

        private bool PuedeVerCliente(long clienteId) => ClientePermitido(clienteId);

        // The order with its kiosk (Abaco) link and company.
        private static Task<dynamic?> ObtenerPedidoAsync(System.Data.IDbConnection db, int idPedido)
            => Dapper.SqlMapper.QueryFirstOrDefaultAsync<dynamic?>(db, EnlaceComercialPro.Utilidades.Sql.PedidoAbaco, new { idPedido });

        // The online order linked to the order takes the order's employee.
        private static Task<int> SincronizarAsignacionEnlace(SqlConnection db, int idPedido, int idEmpleado)
            => Dapper.SqlMapper.ExecuteAsync(db, EnlaceComercialPro.Utilidades.Sql.PedidoInternetReasignar, new { idPedido, idEmpleado });

        // Cancels the order's document in the ERP through the bridge's documents API; a refusal
        // keeps the bridge's status code and a message fit to show.
        private async Task<(bool Ok, int HttpStatus, string Error)> DarDeBajaPedidoBritevexAsync(long documentId, long idEmpresa)
        {
            using var http = _bridgeFactory.Create(TimeSpan.FromSeconds(60));
            using var contenido = new StringContent(System.Text.Json.JsonSerializer.Serialize(new { documentId, idEmpresa }), Encoding.UTF8, "application/json");
            using var resp = await http.PostAsync("api/documentos/cancelar", contenido);
            if (resp.IsSuccessStatusCode) return (true, (int)resp.StatusCode, "");
            var cuerpo = await resp.Content.ReadAsStringAsync();
            return (false, (int)resp.StatusCode, MensajeBridgeSeguro(cuerpo, "No se pudo dar de baja el documento.", "Baja de pedido en BriteVex"));
        }
            // Invoicing an order (facturar/{idPedido}) over the module's invoicing data class
        // (PedidosFacturarDatos): the invoice document is CfdiDocId, the source document of an
        // earlier attempt FacturaRelacionadaID.
        private static Task<dynamic?> LeerPedidoFacturaAsync(SqlConnection db, int idPedido)
            => Dapper.SqlMapper.QueryFirstOrDefaultAsync<dynamic?>(db, @"SELECT BusinessEntityID AS ClienteId, EstatusTExtra AS EstatusFactura, CfdiDocId AS DocumentIdFinal,
       DetalleJSON AS ProductosJson, CAST(NULL AS nvarchar(200)) AS Titulo
FROM NETSAT_Pedidos WITH (NOLOCK) WHERE PedidoID=@id", new { id = idPedido });

        private static Task<int> TomarCandadoAsync(SqlConnection db, string recurso)
            => EnlaceComercialPro.Modulos.Plataforma.Datos.CandadosSesion.AdquirirAsync(db, recurso);

        private static Task<string?> LeerEstatusFacturaAsync(SqlConnection db, int idPedido)
            => PedidosFacturarDatos.EstatusAsync(db, idPedido);

        private static async Task<long?> LeerDocumentIdFinalAsync(SqlConnection db, int idPedido)
        {
            var fila = await PedidosFacturarDatos.PedidoReleidoAsync(db, idPedido);
            return fila?.CfdiDocId == null ? null : Convert.ToInt64(fila.CfdiDocId);
        }

        private static Task<long?> LeerIntentoDocIdAsync(SqlConnection db, int idPedido)
            => PedidosFacturarDatos.FacturaAsync(db, idPedido);

        private static Task<int> GuardarIntentoDocIdAsync(SqlConnection db, int idPedido, long documentId)
            => PedidosFacturarDatos.RellenarDocPedidoAsync(db, idPedido, documentId);

        private static Task<int> VincularFacturaPedidoAsync(SqlConnection db, int idPedido, long documentId)
            => PedidosFacturarDatos.AdoptarFacturaAsync(db, idPedido, documentId);

        private static Task<long?> BuscarProductoIdAsync(SqlConnection db, string codigo)
            => PedidosFacturarDatos.ProductoPorCodigoAsync(db, codigo);

        private static Task<IEnumerable<(long IdOCodigo, decimal Ent)>> LeerCantidadesDocumentoAsync(SqlConnection db, long documentId)
            => PedidosFacturarDatos.EntregadoPorProductoAsync(db, documentId);

        private static Task<(string? Intento, long? Doc)> LeerIntentoFacturaAsync(SqlConnection db, int idPedido)
            => PedidosFacturarDatos.IntentoAsync(db, idPedido);

        private static Task<int> MarcarIntentoFacturaAsync(SqlConnection db, int idPedido)
            => PedidosFacturarDatos.MarcarIntentoAsync(db, idPedido);

        private static Task<int> GuardarFacturaPedidoAsync(SqlConnection db, int idPedido, long documentId, string productosJson, string parcial, bool limpiarIntento)
            => PedidosFacturarDatos.MarcarFacturadoAsync(db, idPedido, documentId, productosJson, parcial, limpiarIntento);

        private static Task<int> SincronizarDocLorlerelAsync(SqlConnection db, long documentId)
            => Dapper.SqlMapper.ExecuteAsync(db, EnlaceComercialPro.Utilidades.Sql.PedidoSincronizarDocLorlerel, new { documentId });

        // What is still to invoice per line: the quantity already on the source document is taken
        // from the lines of its product in order, so 10 ordered with 6 invoiced leaves 4.
        internal static (decimal[] Cantidades, bool Parcial) CalcularPendientesPorFacturar(
            IReadOnlyList<(long ProductoId, decimal Cantidad)> lineas, IReadOnlyDictionary<long, decimal> yaFacturado)
        {
            var restante = new Dictionary<long, decimal>(yaFacturado);
            var cantidades = new decimal[lineas.Count];
            bool parcial = false;
            for (int i = 0; i < lineas.Count; i++)
            {
                var (productoId, cantidad) = lineas[i];
                var ya = restante.TryGetValue(productoId, out var r) && r > 0 ? r : 0m;
                var usado = Math.Min(ya, cantidad);
                cantidades[i] = cantidad - usado;
                restante[productoId] = ya - usado;
                if (usado > 0) parcial = true;
            }
            return (cantidades, parcial);
        }

        // A line field read under any of its names: the first present one; a number or other value
        // is read as text, a missing field as "".
        internal static string PropString(JsonElement linea, params string[] nombres)
        {
            if (linea.ValueKind != JsonValueKind.Object) return "";
            foreach (var n in nombres)
                if (linea.TryGetProperty(n, out var v) && v.ValueKind != JsonValueKind.Null)
                    return v.ValueKind == JsonValueKind.String ? (v.GetString() ?? "").Trim() : v.ToString();
            return "";
        }

        // A line number read under any of its names: a JSON number or a numeric text (invariant);
        // missing or unreadable gives 0.
        internal static decimal PropDecimal(JsonElement linea, params string[] nombres)
        {
            if (linea.ValueKind != JsonValueKind.Object) return 0m;
            foreach (var n in nombres)
            {
                if (!linea.TryGetProperty(n, out var v)) continue;
                if (v.ValueKind == JsonValueKind.Number && v.TryGetDecimal(out var d)) return d;
                if (v.ValueKind == JsonValueKind.String && decimal.TryParse(v.GetString(), NumberStyles.Number, CultureInfo.InvariantCulture, out d)) return d;
            }
            return 0m;
        }
            // Taking a customer order (POST api/pedidos): the order's own statements in
        // PedidoClienteDatos and PedidosDatos; the seller, message and notification statements are
        // compile-only (Sql.Piezas.cs). The size limits are those the line editor applies.
        private const int MaxPedidoJsonLength = 200000;
        private const int MaxComentariosLength = 500;

        private static Task<int?> TraducirReferenciaAProductIdAsync(SqlConnection db, string referencia)
            => PedidoClienteDatos.ProductoALaVentaAsync(db, referencia);

        private static Task<int> ObtenerVendedorAsignadoAsync(SqlConnection db, int businessEntityId)
            => Dapper.SqlMapper.ExecuteScalarAsync<int>(db, EnlaceComercialPro.Utilidades.Sql.ClienteVendedorAsignado, new { businessEntityId });

        private static Task<int> CrearMensajePedidoAsync(SqlConnection db, SqlTransaction tx, string nombre)
            => Dapper.SqlMapper.ExecuteScalarAsync<int>(db, EnlaceComercialPro.Utilidades.Sql.PedidoMensajeCrear, new { nombre }, tx);

        private static Task<int?> ProcesarPedidoClienteAsync(SqlConnection db, SqlTransaction tx, string usuario, int businessEntityId, string planta, string notas, string detalle)
            => PedidoClienteDatos.PedidoIgualRecienteAsync(db, tx, usuario, businessEntityId, planta, notas, detalle);

        private static Task<int> GenerarIdPedidoClienteAsync(SqlConnection db, SqlTransaction tx, int businessEntityId, string? planta, string? notas, string detalle, string usuario)
            => PedidoClienteDatos.InsertarAsync(db, tx, businessEntityId, planta ?? "", notas ?? "", detalle, usuario);

        private static Task<int> AsociarMensajeClienteAsync(SqlConnection db, int idPedido, SqlTransaction tx)
            => Dapper.SqlMapper.ExecuteAsync(db, EnlaceComercialPro.Utilidades.Sql.PedidoMensajeAsociar, new { idPedido }, tx);

        private static Task<Modelos.PedidoDocBriteVexnfo?> ObtenerInfoDocLorlerelAsync(SqlConnection db, long documentId)
            => PedidosDatos.DocLorlerelAsync(db, documentId);

        private static Task<int> EncolarNotificacionPedidoClienteAsync(SqlConnection db, int idPedido, long pedidoClienteId)
            => Dapper.SqlMapper.ExecuteAsync(db, EnlaceComercialPro.Utilidades.Sql.PedidoClienteNotificacion, new { idPedido, pedidoClienteId });
    }
}
