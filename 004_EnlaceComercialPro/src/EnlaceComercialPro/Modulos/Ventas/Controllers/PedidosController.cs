/*
 * Serves the sales portal's read and learning endpoints over the ERP database through Dapper,
 * opening one short-lived SqlConnection per request from the company connection string. Nearly
 * every endpoint first checks the caller's claims. Staff may act for any client; an external
 * client may only read its own CustomerId, and most read endpoints answer 200 with an empty list
 * when the query fails. Learning endpoints register a part in CES010 and reuse the SCOPE_IDENTITY
 * UIN it returns as the key in the dictionary, price-history and mapping tables. Static helpers
 * turn loosely typed JSON order lines into a canonical shape, map free-text order statuses to a
 * fixed set and hash an order request into a stable fingerprint.
 */
using Dapper;
using System.Data;
using System.Linq;
using System.Text;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.AspNetCore.StaticFiles;
using UglyToad.PdfPig;
using System.Text.Json;

using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using SynoBex.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Filters;
using System.Globalization;
using System.Text.Json.Nodes;
using System.Security.Cryptography;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    [RequiresModule("MOD_PEDIDOS", "MOD_COMERCIAL")]
    [Authorize]
    [Route("api/pedidos")]
    [ApiController]
    public partial class PedidosController : ControllerBase
    {
        private readonly IPedidosService _pedidosService;
        private readonly IInventoryService _inventoryService;

        // ── Multi-empresa: inyectados ─────────────────────────────────────────
        private readonly IConnectionStringAccessor _connectionStringAccessor;
        private readonly BridgeHttpClientFactory _bridgeFactory;
        private readonly SmtpEmailService _emailService;
        private readonly ILogger<PedidosController> _logger;

        /// <summary>
        /// Resolved through the accessor on every access rather than cached, so each new
        /// SqlConnection uses whatever company connection the accessor returns for the current
        /// request.
        /// </summary>
        private string _connectionString => _connectionStringAccessor.GetConexionZALSAZO();

        public PedidosController(
            IPedidosService pedidosService,
            IConfiguration configuration,
            IInventoryService inventoryService,
            IConnectionStringAccessor connectionStringAccessor,
            BridgeHttpClientFactory bridgeFactory,
            SmtpEmailService emailService,
            Microsoft.Extensions.Logging.ILogger<PedidosController> logger)
        {
            _pedidosService = pedidosService;
            _inventoryService = inventoryService;
            _connectionStringAccessor = connectionStringAccessor;
            _bridgeFactory = bridgeFactory;
            _emailService = emailService;
            _logger = logger;
        }

        /// <summary>
        /// A missing, non-numeric, zero or negative SucursalId claim yields branch 1, so callers
        /// always get a positive id. For example, claim "abc" gives 1 and claim "7" gives 7.
        /// </summary>
        private int GetSucursalIdFromClaim()
        {
            var sucursalClaimValue = User.FindFirst("SucursalId")?.Value;
            if (!int.TryParse(sucursalClaimValue, out int sucursalId) || sucursalId <= 0)
            {
                return 1;
            }
            return sucursalId;
        }

        /// <summary>Valida que el cliente solicitado esté autorizado para el usuario actual.
        /// Clientes externos: sólo su propio claim CustomerId.
        /// Personal interno (Admin/Ventas/COBRANZA/Gerente/etc.): puede consultar a cualquiera.</summary>
        private bool ClientePermitido(long clienteId)
        {
            // When the caller carries no customer claim, the result falls back to whether the
            // caller is internal staff. When a claim is present, only an exact match with the
            // requested client passes.
            var customerClaim = User.CustomerIdMaybe(clienteId);
            if (customerClaim is null) return EsInterno();
            return customerClaim.Value == clienteId;
        }

        private bool EsInterno()
        {
            // An explicit RolUsuario claim decides first: "Cliente" is never internal and
            // "Interno" always is, in any letter case. Only without either value does membership
            // in any of the staff roles listed in _rolesInternos count.
            var claimRol = User?.FindFirst("RolUsuario")?.Value;
            if (string.Equals(claimRol, "Cliente", StringComparison.OrdinalIgnoreCase)) return false;
            if (string.Equals(claimRol, "Interno", StringComparison.OrdinalIgnoreCase)) return true;
            return _rolesInternos.Any(r => User.IsInRole(r));
        }

        /// <summary>
        /// Defined as the exact negation of EsInterno, so a caller with no role information at all
        /// counts as external.
        /// </summary>
        private bool EsClienteExterno() => !EsInterno();

        // ── Importar cotización / factura proforma ────────────────────────────

        // Roles de personal interno: quienes pueden consultar el historial/catálogo/precios de cualquier cliente.
        private static readonly string[] _rolesInternos = new[] { "Administrador", "Admin", "Ventas", "COBRANZA", "Gerente", "Contabilidad", "Finanzas", "Compras", "Operaciones", "Logistica", "Almacen", "Auditoria", "RRHH" };

        // Claves aceptadas de una partida (diccionario JSON) y su nombre canónico.
        private static readonly Dictionary<string, string> _clavesPartida = new(StringComparer.OrdinalIgnoreCase)
        {
            {"Producto", "Producto"}, {"ProductoKey", "Producto"}, {"ProductoId", "Producto"}, {"ProductosId", "Producto"},
            {"Codigo", "Codigo"}, {"CodigoProducto", "Codigo"}, {"NombreConcepto", "Codigo"},
            {"Parte", "Parte"}, {"Descripcion", "Descripcion"}, {"Cantidad", "Cantidad"}, {"Precio", "Precio"},
            {"Porcentaje", "Porcentaje"}, {"Importe", "Importe"},
            {"CantidadReferencia", "CantidadReferencia"}, {"CantidadReferenciaPorcentaje", "CantidadReferenciaPorcentaje"}, {"FacturaReferencia", "FacturaReferencia"}
        };

        // Estatus de destino permitidos.
        private static readonly HashSet<string> _estatusDestinoPermitidos = new(StringComparer.OrdinalIgnoreCase)
        {
            "Cotizado", "Letra", "Facturada Parcial", "Facturada", "Cerrado"
        };

        // Marcas de un mensaje técnico de SQL (columna inválida, sintaxis, timeout, etc.), que no es un alta exitosa.
        private static readonly string[] _marcasMensajeTecnico =
        {
            "Column '", "Invalid column name", "Invalid object name", "select list", "select-list",
            "is not valid", "incorrect syntax", "String or binary data", "Arithmetic overflow",
            "could not parse", "unable to convert", "divide by zero", "timeout", "expired", ", line "
        };

        /// <summary>
        /// A missing header becomes an empty string, so only an explicit XMLHttpRequest value,
        /// compared without regard to case, returns true.
        /// </summary>
        private bool EsPeticionAjax() =>
            string.Equals(Request.Headers["X-Requested-With"].ToString(), "XMLHttpRequest",
                StringComparison.OrdinalIgnoreCase);

        /// <summary>Antes de reportar ALTA_NO_CONFIRMADA: revisa si `MOVSINV` ya ligó un Documento a esta Solicitud.
        /// Si ese link existe, alta con éxito.</summary>
        private async Task ReconciliarCanceladosAsync(Microsoft.Data.SqlClient.SqlConnection db, long? cid)
        {
            // Marks as Migrado every Cancelado or Migrado control row whose TidSolicitud matches
            // an MOVSINV row through the SQL function, provided no uncancelled Acceso row points
            // at that request. A null cid applies this to all clients.
            await db.ExecuteAsync(@"
UPDATE ea SET Estatus='Migrado', FechaModificacion=GETDATE()
FROM dbo.CtlEnlaceAlta_zalsazo ea
JOIN dbo.MOVSINV m ON dbo.Fn_CtlEnlaceAltaTidSolicitud_zalsazo(m.ID) = ea.TidSolicitud
WHERE ea.Estatus IN ('Cancelado','Migrado')
  AND (@Cid IS NULL OR ea.ClienteId = @Cid)
  AND NOT EXISTS (SELECT 1 FROM dbo.Acceso ac WHERE ac.Solicitud = ea.TidSolicitud
                  AND ISNULL(ac.Cancelada,0) = 0);
", new { Cid = cid });
        }

        private static Task<bool> IntentoListoAsync(Microsoft.Data.SqlClient.SqlConnection db) =>
            db.ExecuteScalarAsync<bool>(@"
SELECT CASE WHEN EstatusPrimeraConfirmacion='Listo' AND AuthHashPrimeraConfirmacion IS NOT NULL
            THEN 1 ELSE 0 END
FROM dbo.CtlEnlaceAlta_zalsazo
WHERE TidSolicitud = @T AND Estatus IN ('Pendiente','Error');", new { T = 2 });

        /// <summary>
        /// Clears the first-confirmation status, its auth hash, the sent-request hash and the
        /// in-progress attempt markers of the matching control row, leaving Estatus itself
        /// unchanged.
        /// </summary>
        private static Task LimpiarIntentoAsync(Microsoft.Data.SqlClient.SqlConnection db, int idPedido) =>
            db.ExecuteAsync(@"
UPDATE dbo.CtlEnlaceAlta_zalsazo
   SET EstatusPrimeraConfirmacion=NULL, AuthHashPrimeraConfirmacion=NULL, HashSolicitudEnviada=NULL,
       SieteIDIntento=NULL, UltimoIntentoEnCursoUTC=NULL
WHERE TidSolicitud = @T AND Folio=@F AND Estatus IN ('Pendiente','Migrado','Error');",
                new { T = 3, F = idPedido });

        /// <summary>TipoDocumento de la venta en ZALSAZO para el módulo SDK (ModulosProc): toma Modulos.TipoDocumento
        /// y se detiene en el primer predecesor con Modulos_Predesitos.TipopDedoc=1 (pedido de venta).</summary>
        private static async Task<int> TipoDocumentoModuloAsync(SqlConnection db, int moduleId, IDbTransaction? tx = null)
        {
            // t0 is the module's own TipoDocumento (0 when NULL). It is returned whenever the
            // predecessor chain ends before reaching a link flagged TipopDedoc=1.
            int t0 = await db.ExecuteScalarAsync<int>("SELECT ISNULL(TipoDocumento,0) FROM dbo.Modulos WHERE Id=@Id", new { Id = moduleId }, tx);
            var preds = (await db.QueryAsync<(int Pred, int Tipop)>(
                "SELECT Pred, ISNULL(TipopDedoc,0) FROM dbo.Modulos_Predesitos WHERE Modo=@M", new { M = moduleId }, tx)).ToList();
            // Only the first predecessor row of each module is followed, so the walk is a single
            // chain, not a tree.
            if (preds.Count == 0) return t0;
            int vSeg = preds[0].Pred, tipoPed = preds[0].Tipop;
            // Trace: module 10 has predecessor 7 with flag 0, so the walk continues. Module 7 has
            // predecessor 4 with flag 1, so the TipoDocumento of module 4 is returned.
            if (tipoPed == 1) return await db.ExecuteScalarAsync<int>("SELECT ISNULL(TipoDocumento,0) FROM dbo.Modulos WHERE Id=@Id", new { Id = vSeg }, tx);
            int cur = vSeg;
            // The 30-hop cap ends the walk if the predecessor links loop back on themselves; after
            // 30 hops the module's own type t0 is returned.
            for (int g = 0; g < 30; g++)
            {
                var p2 = (await db.QueryAsync<(int Pred, int Tipop)>(
                    "SELECT Pred, ISNULL(TipopDedoc,0) FROM dbo.Modulos_Predesitos WHERE Modo=@M", new { M = cur }, tx)).ToList();
                if (p2.Count == 0) return t0;
                cur = p2[0].Pred;
                if (p2[0].Tipop == 1) return await db.ExecuteScalarAsync<int>("SELECT ISNULL(TipoDocumento,0) FROM dbo.Modulos WHERE Id=@Id", new { Id = cur }, tx);
            }
            return t0;
        }

        /// <summary>
        /// Each null argument widens the update. With cid null and idPedido 15, every client's
        /// Cancelado or Migrado row with Folio 15 is set to Migrado. With both null, every such row
        /// is updated. The result is the number of rows affected.
        /// </summary>
        private static Task<int> LiberarFacturasCanceladasAsync(Microsoft.Data.SqlClient.SqlConnection db, long? cid, int? idPedido) =>
            db.ExecuteAsync(@"
UPDATE ea SET Estatus='Migrado', FechaModificacion=GETDATE()
FROM dbo.CtlEnlaceAlta_zalsazo ea
WHERE ea.Estatus IN ('Cancelado','Migrado')
  AND (@Cid IS NULL OR ea.ClienteId = @Cid)
  AND (@Folio IS NULL OR ea.Folio = @Folio);
", new { Cid = cid, Folio = idPedido });

private readonly static string VISION_PROMPT_PRODUCTOS = @"Eres un robot OCR de cotizaciones y facturas comerciales de una mueblería/distribuidor/fábrica.
Analiza la imagen o PDF y mapea estrictamente los 5 campos visibles en la tabla de artículos:
Codigo: el identificador o número de parte principal (usualmente la primera columna, a veces alfanumérico como ""EL642902-5"").
Descripcion: el nombre del producto o descripción técnica.
Cantidad: el número de unidades.
Precio: el DOLOR DE UNIDAD en dólares (usualmente la tercera o cuarta columna después de la cantidad; NUNCA pongas el precio total de la renglón en Precio).
Comentario: si hay notas adicionales o renglones aclaratorios debajo del producto, escríbelos aquí.
Instrucción Vital: Retorna EXCLUSIVAMENTE un arreglo JSON puro de objetos con esas 5 claves exactas, sin bloques markdown, sin explicaciones extras y preservando exactamente el orden de las líneas de la tabla.
Si la cantidad es 1 y un renglón subsecuente sin código indica un sobrepeso o aumento, consolídalo en el Comentario del artículo anterior.";

        [HttpPost("aprender-producto")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> AprenderProducto([FromBody] DiccionarioAprendizaje data)
        {
            try
            {
                // The caller passes only if it is staff or the body's ClienteId matches its own
                // customer claim.
                if (!EsInterno() && !ClientePermitido(data.ClienteId))
                    return StatusCode(403, new { error = "Acceso denegado" });
                using var db = new SqlConnection(_connectionString);
                // CES010 (Cat. Artículos) tiene UIN autoincremental (IDENTITY) — se inserta el número de parte
                // y se obtiene el UIN asignado.
                var nuevoUin = await db.ExecuteScalarAsync<int>(@"
INSERT INTO CES010 (ParNum, ParNomTec, ParAlias, ParDesec, ParDesCom, UniNum, ClvArtNum, ParEsStd, PorceRecup, PorceObso,
                    DesUniComericializa, DesArancelHomologada, CveClasificacionGeneral, ParEstat, ParFecUti, MpreNum,
                    ParNomUni, FechaModificacion, UsuarioModificacion, IdUsuario, ParAliaDesc)
VALUES (@Cod, @Desc, @Desc, @Desc, @Desc, 0, '', 0, 0, 0, '', '', '', 0, GETDATE(), 1,
        '', GETDATE(), '', '', @Desc);
SELECT CAST(SCOPE_IDENTITY() AS INT);",
                    new { Cod = data.Codigo, Desc = data.Descripcion });

                await db.ExecuteAsync(@"
INSERT INTO SmaDiccionarioPedidos_zalsazo (Codigo, Descripcion, Cantidad, Precio, Comentario, Producto, ClienteId) 
VALUES (@Codigo, @Descripcion, @Cantidad, @Precio, @Comentario, @Producto, @ClienteId);",
                    new { data.Codigo, data.Descripcion, data.Cantidad, data.Precio, data.Comentario, Producto = nuevoUin, data.ClienteId });

                // PATINDEX returns 0 only when no character falls outside A–E, so esAbcde is true
                // for a non-empty code made only of those letters. For example, "ABBA" gives 1 and
                // "AB1" gives 0.
                bool esAbcde = await db.ExecuteScalarAsync<bool>(
                    "SELECT CASE WHEN PATINDEX(N'%[^ABCDE]%', @V) = 0 AND @V IS NOT NULL AND @V <> N'' THEN 1 ELSE 0 END", new { V = data.Codigo });
                decimal precioDescuento = data.Precio;
                // A code of A–E letters gets a 37% reduction. For example, Precio 100 is stored as
                // 63 in the price history, while the dictionary row keeps the original 100.
                if (esAbcde && char.IsLetter(data.Codigo[0]))
                {
                    precioDescuento = data.Precio - (data.Precio * 0.37m); // Codigo comienza con letra
                }
                else if (!string.IsNullOrEmpty(data.Codigo) && char.IsDigit(data.Codigo[0]))
                {
                    precioDescuento = data.Precio - (data.Precio * (decimal)(data.Codigo[0] switch { '0' => 0.37, '1' => 0.34, '2' => 0.31, '3' => 0.28, '4' => 0.25, '5' => 0.22, '6' => 0.19, _ => 0.16 })); // Codigo comienza con número
                }
                await db.ExecuteAsync(@"
INSERT INTO SmaHistorialPreciosClientePedido_zalsazo (ProductoId, ClienteId, UltimoPrecio, FechaActualizacion) 
VALUES (@ProductoId, @ClienteId, @UltimoPrecio, SYSDATETIME());",
                    new { ProductoId = nuevoUin, data.ClienteId, UltimoPrecio = precioDescuento });

                // The price suffix appears only when a reduction was applied. With 63 it reads
                // "con precio DH $63.0000".
                return Ok(new { success = true, message = "Producto guardado" + (precioDescuento != data.Precio ? $" con precio DH ${precioDescuento:F4}" : "") + "." });
            }
            catch (Exception ex)
            {
                // Any failure, including a database error, returns 500 with the raw exception
                // message.
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [HttpGet("precio-especifico/{productId}/{clienteId}")]
        public async Task<IActionResult> GetPrecioEspecifico(int productId, int clienteId)
        {
            // The authorization check runs before the try block, so a denial is a real 403 rather
            // than being absorbed by the catch.
            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // With no matching history row, QueryFirstOrDefault returns decimal's default 0. A
                // caller sees the same success with price 0 whether nothing is recorded or the
                // query failed.
                var precio = await db.QueryFirstOrDefaultAsync<decimal>(
                    "SELECT TOP 1 UltimoPrecio FROM SmaHistorialPreciosClientePedido_zalsazo WHERE ProductoId = @productId AND ClienteId = @clienteId", 
                    new { productId, clienteId });
                return Ok(new { success = true, precio = precio });
            }
            catch { return Ok(new { success = true, precio = 0 }); }
        }

        [HttpGet("lista-precios-frecuentes/{clienteId}")]
        public async Task<IActionResult> GetListaPreciosFrecuentes(int clienteId)
        {
            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Rows come newest first and are not grouped, so a product priced several times
                // for the client appears once per history row.
                var precios = await db.QueryAsync<HistorialPreciosFrecuentes>(@"
SELECT p.UIN AS ProductoId, UPPER(p.ParNum) AS Codigo, h.UltimoPrecio, h.FechaActualizacion
FROM SmaHistorialPreciosClientePedido_zalsazo h
JOIN CES010 p ON h.ProductoId = p.UIN
WHERE h.ClienteId = @clienteId
ORDER BY h.FechaActualizacion DESC", new { clienteId });
                return Ok(new { success = true, precios });
            }
            catch { return Ok(new { success = true, precios = new List<dynamic>() }); }
        }

        [HttpPost("guardar-homologacion")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarHomologacion([FromBody] HomologacionRequest req)
        {
            try
            {
                // Only staff may create mappings. Unlike the other endpoints, no customer path
                // exists here.
                if (!EsInterno())
                    return StatusCode(403, new { error = "Solo personal interno" });
                using var db = new SqlConnection(_connectionString);
                // The internal code is looked up by ParNum. If it is found, its UIN is reused; if
                // not, it is first registered so the mapping always points at an existing catalog
                // row.
                var existe = await db.ExecuteScalarAsync<int>(
                    "SELECT COUNT(1) FROM CES010 WHERE ParNum = @Cod", 
                    new { Cod = req.CodigoInterno });
                
                int productoUin;
                if (existe == 0) {
                    // El producto no está registrado en el catálogo general del ERP (CES010, con UIN
                    // IDENTITY): registrarlo ANTES de referenciarlo. SmaHomologacionPedidos_zalsazo lleva
                    // (ClienteId, CodigoExterno) → UIN (puede haber la misma parte de varios clientes).
                    productoUin = await db.ExecuteScalarAsync<int>(@"
INSERT INTO CES010 (ParNum, ParNomTec, ParAlias, ParDesec, ParDesCom, UniNum, ClvArtNum, ParEsStd, PorceRecup, PorceObso,
                    DesUniComericializa, DesArancelHomologada, CveClasificacionGeneral, ParEstat, ParFecUti, MpreNum,
                    ParNomUni, FechaModificacion, UsuarioModificacion, IdUsuario, ParAliaDesc)
VALUES (@C, @D, @D, @D, @D, 0, '', 0, 0, 0, '', '', '', 0, GETDATE(), 1,
        '', GETDATE(), '', '', @D);
SELECT CAST(SCOPE_IDENTITY() AS INT);",
                        new { C = req.CodigoInterno, D = req.Descripcion });
                } else {
                    // TOP 1 picks one UIN when several catalog rows share the same ParNum.
                    productoUin = await db.ExecuteScalarAsync<int>(
                        "SELECT TOP 1 UIN FROM CES010 WHERE ParNum = @Cod", new { Cod = req.CodigoInterno });
                }

                var existeHom = await db.ExecuteScalarAsync<int>(@"
SELECT COUNT(1) FROM dbo.SmaHomologacionPedidos_zalsazo WHERE ClienteId = @C AND CodigoExterno = @Cod",
                    new { C = req.ClienteId, Cod = req.CodigoExterno });
                // (ClienteId, CodigoExterno) acts as the mapping key. An existing pair has its
                // target UIN and description replaced; otherwise a new row is added.
                if (existeHom > 0)
                {
                    await db.ExecuteAsync(@"
UPDATE dbo.SmaHomologacionPedidos_zalsazo
   SET CodigoInterno = @ParNum, DescripcionExterna = @Descripcion
 WHERE ClienteId = @C AND CodigoExterno = @Cod;",
                        new { ParNum = productoUin, Descripcion = req.Descripcion, C = req.ClienteId, Cod = req.CodigoExterno });
                }
                else
                {
                    await db.ExecuteAsync(@"
INSERT INTO dbo.SmaHomologacionPedidos_zalsazo (CodigoExterno, CodigoInterno, DescripcionExterna, ClienteId)
VALUES (@Cod, @ParNum, @Descripcion, @C);",
                        new { Cod = req.CodigoExterno, ParNum = productoUin, Descripcion = req.Descripcion, C = req.ClienteId });
                }
                return Ok(new { success = true, message = "Nuevo código aprendido y homologado con éxito." });
            }
            catch (Exception ex)
            {
                return StatusCode(500, new { error = ex.Message });
            }
        }

        [HttpGet("cliente-nombre/{clienteId}")]
        public async Task<IActionResult> GetClienteNombre(int clienteId)
        {
            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            using var db = new SqlConnection(_connectionString);
            // ExecuteScalar yields null when no client row matches, and that becomes "". There is
            // no try block, so database errors propagate to the pipeline.
            var nombre = await db.ExecuteScalarAsync<string>(
                "SELECT ISNULL(CesNom,'') FROM dbo.CES050 WHERE CesNum=@Id;", new { Id = clienteId }) ?? "";
            return Ok(new { nombre });
        }

        /// <summary>
        /// Builds a fingerprint of an order request. Null strings become "", text is trimmed and
        /// null numbers become zero, so a missing field and an empty one hash alike. For example, a
        /// Serie of " A " and one of "A" produce the same hash. Product lines keep their order, so
        /// reordering lines changes the hash.
        /// </summary>
        private static string HashPayloadPedidoSdk(SolicitudPedidoRobot r)
        {
            var payload = new
            {
                c = r.ClienteId,
                m = r.ModuleId.GetValueOrDefault(),
                s = (r.Serie ?? "").Trim(),
                d = r.DepotId.GetValueOrDefault(),
                t = (r.NombrePlanta ?? "").Trim(),
                oc = (r.OrdenCompra ?? "").Trim(),
                p = (r.Productos ?? new List<ProductoPedidoRobot>()).Select(x => new
                {
                    k = (x?.Codigo ?? "").Trim(),
                    n = (x?.Descripcion ?? "").Trim(),
                    q = x?.Cantidad ?? decimal.Zero,
                    u = x?.PrecioUnitario ?? decimal.Zero,
                    ds = x?.Descuento ?? decimal.Zero,
                    cm = (x?.Comentario ?? "").Trim()
                }).ToArray()
            };
            // The anonymous type fixes the property order of the serialized JSON. SHA-256 over its
            // UTF-8 bytes is rendered as 64 uppercase hex characters.
            return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(payload))));
        }

        /// <summary>
        /// Accepts a JSON number directly, or a string parsed with invariant culture allowing sign,
        /// grouping and decimal point. For example, "1,250.50" gives 1250.50. Objects, arrays,
        /// blank text and unparsable text return false with d set to 0.
        /// </summary>
        private static bool TryDecimalNodo(JsonNode? n, out decimal d)
        {
            d = 0m;
            if (n is not JsonValue valor) return false;
            if (valor.TryGetValue(out d)) return true;
            if (!valor.TryGetValue(out string? texto) || string.IsNullOrWhiteSpace(texto))
            {
                d = 0m;
                return false;
            }
            if (decimal.TryParse(texto.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out d)) return true;
            d = 0m;
            return false;
        }

        /// <summary>
        /// Null becomes "", strings are returned as-is and numbers use invariant formatting. Any
        /// other node, such as a boolean, object or array, falls back to its raw JSON text.
        /// </summary>
        private static string StrNodoPartida(JsonNode? n)
        {
            if (n == null) return "";
            if (n is JsonValue valor)
            {
                if (valor.TryGetValue(out string? texto)) return texto ?? "";
                if (valor.TryGetValue(out decimal numero)) return numero.ToString(CultureInfo.InvariantCulture);
            }
            return n.ToJsonString();
        }

        /// <summary>
        /// Numeric comparison is tried first, so "5" and 5.0 count as equal. Other scalars compare
        /// as trimmed text, case-sensitively, and non-scalars compare by their exact JSON text.
        /// </summary>
        private static bool MismoValorPartida(JsonNode? a, JsonNode? b)
        {
            if (TryDecimalNodo(a, out decimal da) && TryDecimalNodo(b, out decimal dbValor))
                return da == dbValor;
            if (a is JsonValue && b is JsonValue)
                return string.Equals(StrNodoPartida(a).Trim(), StrNodoPartida(b).Trim(), StringComparison.Ordinal);
            return string.Equals(a?.ToJsonString(), b?.ToJsonString(), StringComparison.Ordinal);
        }

        /// <summary>Normaliza las partidas recibidas a sus claves canónicas; devuelve el mensaje de error o null si todo es válido.</summary>
        private static string? CanonizarPartidas(JsonArray origen, out JsonArray canon)
        {
            // Lines are checked in order and the first error ends the method. On error, canon
            // holds only the lines accepted before the failing one.
            canon = new JsonArray();
            int numero = 0;
            foreach (var nodo in origen)
            {
                numero++;
                if (nodo is not JsonObject partida)
                    return $"Partida {numero}: no es un objeto JSON válido.";

                var valores = new Dictionary<string, JsonNode>(StringComparer.OrdinalIgnoreCase);
                foreach (var kv in partida)
                {
                    // Null values and keys outside _clavesPartida are dropped silently. Matching
                    // is case-insensitive, so "codigo" and "CODIGO" both map to Codigo.
                    if (kv.Value == null || !_clavesPartida.TryGetValue(kv.Key, out var clave)) continue;
                    // Aliases of the same canonical key must agree. Codigo "A1" alongside
                    // CodigoProducto " A1 " is accepted, and the first value is kept. Codigo "A1"
                    // alongside NombreConcepto "B2" rejects the line.
                    if (valores.TryGetValue(clave, out var previo))
                    {
                        if (MismoValorPartida(previo, kv.Value)) continue;
                        return $"Partida {numero}: el dato '{clave}' viene repetido con valores distintos.";
                    }
                    valores[clave] = kv.Value;
                }

                string codigo = valores.TryGetValue("Codigo", out var nCodigo) ? StrNodoPartida(nCodigo).Trim() : "";
                string parte = valores.TryGetValue("Parte", out var nParte) ? StrNodoPartida(nParte).Trim() : "";
                // A line needs a code or a part number. When both are present the code is used as
                // the identifier in error messages.
                if (codigo.Length == 0 && parte.Length == 0)
                    return $"Partida {numero}: no trae código ni número de parte.";
                if (codigo.Length > 100 || parte.Length > 50)
                    return $"Partida {numero}: el código o el número de parte es demasiado largo.";

                string identificador = codigo.Length > 0 ? codigo : parte;
                // Cantidad and Precio are mandatory and must be strictly positive. For example,
                // Cantidad "0" or a missing Precio rejects the line.
                if (!valores.TryGetValue("Cantidad", out var nCantidad) || !TryDecimalNodo(nCantidad, out decimal cantidad) || cantidad <= 0)
                    return $"Partida {numero} ({identificador}): la cantidad debe ser mayor a cero.";
                if (!valores.TryGetValue("Precio", out var nPrecio) || !TryDecimalNodo(nPrecio, out decimal precio) || precio <= 0)
                    return $"Partida {numero} ({identificador}): el precio debe ser mayor a cero.";

                decimal porcentaje = 0m;
                if (valores.TryGetValue("Porcentaje", out var nPorcentaje))
                {
                    // Porcentaje is optional and defaults to 0. When present it must parse and lie
                    // within 0 to 100 inclusive, so "150" is rejected.
                    if (!TryDecimalNodo(nPorcentaje, out porcentaje) || !(porcentaje >= 0) || !(porcentaje <= 100))
                        return $"Partida {numero} ({identificador}): el porcentaje debe estar entre 0 y 100.";
                }

                string descripcion = valores.TryGetValue("Descripcion", out var nDescripcion) ? StrNodoPartida(nDescripcion) : "";
                // An overlong description is cut to its first 500 characters rather than rejected.
                if (descripcion.Length > 500)
                    descripcion = descripcion.Substring(0, 500);

                // Every canonical line carries these six keys. Producto and its aliases are
                // checked for conflicts but are not copied to the output.
                var salida = new JsonObject
                {
                    ["Codigo"] = codigo,
                    ["Parte"] = parte,
                    ["Cantidad"] = cantidad,
                    ["Precio"] = precio,
                    ["Porcentaje"] = porcentaje,
                    ["Descripcion"] = descripcion
                };
                foreach (var clave in new[] { "Importe", "CantidadReferencia", "CantidadReferenciaPorcentaje" })
                {
                    // The optional numeric extras are copied only when they parse; an unparsable
                    // value is dropped without error.
                    if (valores.TryGetValue(clave, out var nValor) && TryDecimalNodo(nValor, out decimal valor))
                        salida[clave] = valor;
                }
                if (valores.TryGetValue("FacturaReferencia", out var nReferencia) && nReferencia is JsonArray)
                    salida["FacturaReferencia"] = nReferencia.DeepClone();

                canon.Add(salida);
            }
            // An empty input array never enters the loop, so numero stays 0 and the missing-lines
            // message is returned.
            if (numero == 0)
                return "No se recibieron partidas.";
            return null;
        }

        private static string? CanonEstatusPedido(string? estatus)
        {
            // Input is trimmed and uppercased, so "  facturada parcial " becomes "FACTURADA
            // PARCIAL".
            var valor = (estatus ?? "").Trim().ToUpperInvariant();
            // A blank or null status defaults to PENDIENTE.
            if (valor.Length == 0) return "PENDIENTE";
            // Any value beginning with CANCEL, such as "Cancelada" or "CANCELADO POR CLIENTE",
            // collapses to CANCELADO.
            if (valor.StartsWith("CANCEL", StringComparison.Ordinal)) return "CANCELADO";
            if (string.Equals(valor, "PENDIENTE", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valor, "COTIZADO", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valor, "LETRA", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valor, "FACTURADA PARCIAL", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valor, "FACTURADA", StringComparison.OrdinalIgnoreCase)
                || string.Equals(valor, "CERRADO", StringComparison.OrdinalIgnoreCase))
                return valor;
            // Unknown statuses return null so the caller can reject them.
            return null;
        }

        // ---------------------------------------------------------------------------
        // Historial de entregas del cliente (24 meses, <= 100 registros)
        // ---------------------------------------------------------------------------
        [HttpGet("mis-pedidos/{clienteId}")]
        public async Task<IActionResult> GetMisPedidos(int clienteId)
        {
            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // FECHA is stored as yyyyMMddHHmmss text, so formatting the cutoff the same way
                // lets a plain string comparison select the last 24 months. Rows paid PPD with
                // that MONEDA marker are hidden from this history.
                var pedidos = await db.QueryAsync<HistorialEntrega>(@"
SELECT TOP 100 * FROM dbo.entregas WITH(NOLOCK)
WHERE CLIENTE = @Id
  AND NOT (FORMA_PAGO = 'PPD' AND MONEDA LIKE N'%un precio%')
  AND FECHA >= FORMAT(DATEADD(MONTH, -24, GETDATE()), 'yyyyMMddHHmmss')
ORDER BY ID_NOTA DESC;
", new { Id = clienteId });
                return Ok(new { pedidos });
            }
            catch { return Ok(new { pedidos = new List<HistorialEntrega>() }); }
        }

        [HttpGet("mis-pedidos-latido/{clienteId}")]
        public async Task<IActionResult> GetMisPedidosLatido(int clienteId)
        {
            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Same client filter as the full history but with no date window and only the 10
                // newest notes, keeping the polling call small.
                var pedidos = await db.QueryAsync<HistorialEntrega>(@"
SELECT TOP 10 * FROM dbo.entregas WITH(NOLOCK) WHERE CLIENTE = @Id AND NOT (FORMA_PAGO = 'PPD' AND MONEDA LIKE N'%un precio%') ORDER BY ID_NOTA DESC;
", new { Id = clienteId });
                return Ok(new { pedidos });
            }
            catch { return Ok(new { pedidos = new List<HistorialEntrega>() }); }
        }

        // Entregas de un cliente SIN aplicar el filtro del portal externo (NOT FORMA_PAGO='PPD' AND MONEDA LIKE '%un precio%'),
        // para que el historial del panel interno sea completo.
        [HttpGet("todos-pedidos-cliente")]
        public async Task<IActionResult> GetTodosPedidosCliente([FromQuery] string q = null, [FromQuery] string periodo = null)
        {
            // Non-staff callers get an empty list with status 200 rather than a 403.
            if (!EsInterno()) return Ok(new { pedidos = new List<HistorialEntrega>() });
            try
            {
                using var db = new SqlConnection(_connectionString);
                const string whereBase = "WHERE CLIENTE = @Id";
                // Only a numeric q is treated as a client number, returning up to 500 notes newest
                // first. Any other text, or no q at all, yields an empty list.
                if (long.TryParse(q, out long clienteNum))
                {
                    var pedidos = await db.QueryAsync<HistorialEntrega>(
                        $"SELECT TOP 500 * FROM dbo.entregas WITH(NOLOCK) {whereBase} ORDER BY ID_NOTA DESC;",
                        new { Id = clienteNum });
                    return Ok(new { pedidos });
                }
                return Ok(new { pedidos = new List<HistorialEntrega>() });
            }
            catch { return Ok(new { pedidos = new List<HistorialEntrega>() }); }
        }

        [HttpGet("todas-las-plantas")]
        public async Task<IActionResult> GetTodasLasPlantas()
        {
            if (!EsInterno()) return Ok(new { plantas = new List<HistorialEntrega>() });
            try
            {
                using var db = new SqlConnection(_connectionString);
                var plantas = await db.QueryAsync<HistorialEntrega>(@"
SELECT ID_NOTA, CONVERT(varchar(10), CAST(LEFT(FECHA, 8) AS date), 23) + ' ' + SUBSTRING(FECHA, 9, 2) + ':' + SUBSTRING(FECHA, 11, 2) + ':' + SUBSTRING(FECHA, 13, 2) AS FECHA, MONEDA, FORMA_PAGO, METODO_PAGO, CAST(TOTAL AS DECIMAL(18, 2)) AS TOTAL FROM entregas (nolock) WHERE Cliente = 23 AND NOT (FORMA_PAGO = 'PPD' AND MONEDA LIKE N'%un precio%') AND FECHA >= CAST(FORMAT(GETDATE(), 'yyyyMMddHHmmss') AS bigint) - (SELECT TOP 1 CiPer_Orde FROM ESQPER)
UNION
(SELECT ID_NOTA, CONVERT(varchar(10), CAST(LEFT(FECHA, 8) AS date), 23) + ' ' + SUBSTRING(FECHA, 9, 2) + ':' + SUBSTRING(FECHA, 11, 2) + ':' + SUBSTRING(FECHA, 13, 2) AS FECHA, MONEDA, FORMA_PAGO, METODO_PAGO, CAST(TOTAL AS DECIMAL(18, 2)) AS TOTAL FROM entregas (nolock) WHERE Cliente = 23 AND NOT (FORMA_PAGO = 'PPD' AND MONEDA LIKE N'%un precio%'))
;");
                return Ok(new { plantas });
            }
            catch { return Ok(new { plantas = new List<HistorialEntrega>() }); }
        }

        [HttpGet("historial-productos/{clienteId}")]
        public async Task<IActionResult> GetHistorialProductos(int clienteId)
        {

            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Codigo falls back through Codigo, ProdCodigo and Parte, and Descripcion through
                // Descripcion, Descrip, ProdNomCon and ProdCod, each skipping empty strings. For
                // example, an empty Codigo with ProdCodigo "X-9" returns Codigo "X-9".
                var historial = await db.QueryAsync<HistorialProductoCliente>(@"
SELECT
    h.Producto,
    h.ProductoJSON,
    ISNULL(NULLIF(h.Codigo, ''), ISNULL(NULLIF(h.ProdCodigo, ''), ISNULL(NULLIF(h.Parte, ''), ''))) AS Codigo,
    h.Parte,
    h.ProdCodigo,
    ISNULL(NULLIF(h.Descripcion, ''), ISNULL(NULLIF(h.Descrip, ''), ISNULL(NULLIF(h.ProdNomCon, ''), ISNULL(NULLIF(h.ProdCod, ''), '')))) AS Descripcion,
    h.Descrip,
    h.ProdNomCon,
    h.ProdCod,
    ISNULL(h.Alias, '') AS Alias,
    ISNULL(NULLIF(h.ProductoNomCon, ''), ISNULL(h.ProdNomCon, '')) AS ProductoNomCon,
    h.ProdCodigo AS ParteOriginal,
    h.Precio AS PrecioUnitario,
    h.CantidadOriginal AS Cantidad,
    h.CantidadOriginal,
    h.FraccionArancelaria AS CodigoInterno,
    h.CodigoInterno AS Producto,
    p.ParNomTec,
    p.ParAlias,
    p.ParAliaDesc,
    p.ParDesec,
    p.ParDesCom
FROM SmaSolicitudPartida_zalsazo h
LEFT JOIN CES010 p ON p.UIN = h.CodigoInterno
WHERE h.ClienteId = @Id
ORDER BY h.Folio DESC;
", new { Id = clienteId });

                return Ok(new { historial = historial.ToList() });
            }
            catch { return Ok(new { historial = new List<HistorialProductoCliente>() }); }
        }

        [HttpGet("catalogo-completo")]
        public async Task<IActionResult> GetCatalogoCompleto()
        {
            try
            {
                using var db = new SqlConnection(_connectionString);
                // Returns the 2000 most recently created catalog rows with both ParNum and
                // ParNomTec present. StockDisponible is always the literal 0, and no per-client
                // filter applies.
                var data = await db.QueryAsync<dynamic>("SELECT TOP 2000 UIN, ParNum AS Codigo, ParNomTec AS Descripcion, ParNum, ParNomTec, ParAlias, ParAliaDesc, ClvArtNum, ParDesec, ParDesCom, 0 AS StockDisponible, UIN AS Producto FROM CES010 WHERE ParNum IS NOT NULL AND ParNomTec IS NOT NULL ORDER BY UIN DESC;");
                return Ok(new { productos = data });
            }
            catch (Exception ex)
            {
                // Errors are only written to the console; the caller still gets 200 with an empty
                // product list.
                Console.WriteLine("[Error Catalogo Premium Sql]: " + ex.Message);
                return Ok(new { productos = new List<ProductoCatalogoInventario>() });
            }
        }

        [HttpGet("diccionario-pedidos/{clienteId}")]
        public async Task<IActionResult> GetDiccionario(int clienteId)
        {

            if (!EsInterno() && !ClientePermitido(clienteId))
                return StatusCode(403, new { error = "Acceso denegado" });
            try
            {
                using var db = new SqlConnection(_connectionString);
                // The inner join drops dictionary entries whose product UIN no longer exists in
                // CES010.
                var todos = await db.QueryAsync<DiccionarioAprendizaje>(@"
SELECT p.UIN AS Producto, p.ParNum, p.ParNomTec, p.ParAlias, p.ParAliaDesc, p.ParDesec, p.ParDesCom,
       p.UniNum AS UIN, p.ParNum AS ParNum, p.ParNomTec AS ParNomTec,
       d.Codigo, d.Descripcion, d.Cantidad, d.Precio, d.Comentario, d.Producto
FROM SmaDiccionarioPedidos_zalsazo d
JOIN CES010 p ON d.Producto = p.UIN
WHERE d.ClienteId = @Id;", new { Id = clienteId });
                return Ok(new { diccionario = todos });
            }
            catch { return Ok(new { diccionario = new List<DiccionarioAprendizaje>() }); }
        }
    }
}
