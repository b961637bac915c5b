/*
 * Serves the salesperson's mobile app over JSON: the client portfolio with credit, the product
 * catalog, order creation and tracking, status notices, push-token registration, and APK update
 * metadata and download. Each data endpoint first checks EsInterno, then builds a ContextoMovil
 * from the token claims through Ctx and passes it to MovilVendedorServicio, which decides what the
 * caller may see. A null result from the service becomes a 404, and thrown exceptions are logged
 * and turned into a 500 with a fixed message through Error500. The APK endpoints only read
 * configuration through MovilApk and never call the service.
 */
using System.Linq;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Services.Movil;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers
{
    /// <summary>
    /// API que consume la app Android del vendedor. La identidad sale del token
    /// móvil y cada endpoint exige además que el rol sea interno (EsInterno).
    /// Errores: respuesta JSON {ok:false,mensaje} y el detalle en el log.
    /// </summary>
    [ApiController]
    [Route("api/movil/v1")]
    [Authorize(AuthenticationSchemes = "MovilToken")]
    [IgnoreAntiforgeryToken]
    [RequiresModule("MOD_PEDIDOS", "MOD_COMERCIAL")]
    public class MovilVendedorController : ControllerBase
    {
        /// <summary>
        /// All data access goes through this service, and its results are reshaped here into
        /// anonymous JSON objects.
        /// </summary>
        private readonly MovilVendedorServicio _svc;
        /// <summary>
        /// Read only by MovilApk, to locate the APK and its metadata.
        /// </summary>
        private readonly IConfiguration _cfg;
        private readonly ILogger<MovilVendedorController> _log;

        public MovilVendedorController(MovilVendedorServicio svc, IConfiguration cfg, ILogger<MovilVendedorController> log)
        {
            _svc = svc; _cfg = cfg; _log = log;
        }

        /// <summary>Rol del token.</summary>
        private string Rol => User.FindFirst(System.Security.Claims.ClaimTypes.Role)?.Value ?? "";

        /// <summary>
        /// Builds the per-request context from the token's claims, called afresh by each endpoint. A
        /// missing or unparseable device or user id becomes 0 and SucursalId falls back to 1; the
        /// company is the token's default one and the admin flag comes from Rol alone.
        /// </summary>
        private ContextoMovil Ctx()
        {
            var ok = int.TryParse(User.FindFirst("EnrolledDeviceId")?.Value, out var cid) ? cid : 0;
            var cod = User.Identity?.Name ?? "";
            var uid = int.TryParse(User.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier)?.Value, out var u) ? u : 0;
            // Empty when nothing is stored under MovilIp, or when the stored value is not a
            // string.
            var ip  = HttpContext.Items.TryGetValue("MovilIp", out var v) ? (v as string ?? "") : "";
            var al  = int.TryParse(User.FindFirst("SucursalId")?.Value, out var a) ? a : 1;
            return new ContextoMovil(uid, cod, ok, User.FindFirst("EmpresaDefault")?.Value ?? "", MovilAuthDefaults.EsAdmin(Rol), al, ip);
        }

        /// <summary>¿El rol del token es interno del Dashboard?</summary>
        private bool EsInterno() =>
            Seguridad.EsInternoDashboard(Rol, User.FindFirst("EsInternoPerfil")?.Value ?? "");

        /// <summary>
        /// Logs the full exception under the operation name but returns only the given message, so
        /// exception details never reach the response body.
        /// </summary>
        private IActionResult Error500(Exception ex, string op, string msg)
        {
            _log.LogError(ex, "MovilVendedor.{Op}", op);
            return StatusCode(500, new { ok = false, mensaje = msg });
        }

        /// <summary>
        /// El cliente atendido no pertenece a la cartera del vendedor: 404 con el
        /// mismo cuerpo {ok:false} que el resto de endpoints.
        /// </summary>
        private NotFoundObjectResult FueraDeCarteraMovil() => NotFound(new { ok = false, mensaje = Textos.V.ClienteNoAsignado });

        /// <summary>
        /// Cartera de clientes del vendedor, paginada. «filtro» acota la cartera.
        /// </summary>
        [RequiresPermission("Pedidos.*", "PedidosSDK", "FacturasSDK")]
        [HttpGet("clientes")]
        public async Task<IActionResult> Clientes(string? q = null, int pagina = 1, string? filtro = null)
        {
            // Runs before the try block, so a forbidden caller gets a bare 403 without the
            // {ok:false} body.
            if (!EsInterno()) return Forbid();
            try
            {
                // Any page below 1, including 0 and negatives, is clamped to 1.
                pagina = Math.Max(1, pagina);
                // Only the literal cxc, in any letter case, turns the filter on; null or any other
                // value leaves it off.
                var carteraFiltrada = string.Equals(filtro, "cxc", StringComparison.OrdinalIgnoreCase);
                var cat = await _svc.ClientesAsync(Ctx(), Seguridad.Nz(q, ""), carteraFiltrada, pagina);
                // carteraFiltrada reports the service's value, while filtro carries the
                // FiltroPadron label only when the request asked for cxc.
                return Ok(new
                {
                    ok = true, pagina, carteraFiltrada = cat.CarteraFiltrada, filtro = carteraFiltrada ? Textos.V.FiltroPadron : "",
                    totalClientes = cat.TotalClientes, totalVencidos = cat.TotalVencidos, clientes = cat.Clientes
                });
            }
            catch (Exception ex) { return Error500(ex, "Clientes", Textos.V.ErrClientes); }
        }

        [RequiresPermission("Pedidos.*", "PedidosSDK", "FacturasSDK")]
        [HttpGet("clientes/{id:int}")]
        public async Task<IActionResult> Cliente(int id)
        {
            if (!EsInterno()) return Forbid();
            try
            {
                var c = await _svc.ClienteAsync(Ctx(), id);
                // A null record means the id is outside the caller's portfolio, and it is answered
                // as 404 rather than 403.
                if (c is null) return FueraDeCarteraMovil();

                return Ok(new
                {
                    ok = true,
                    cliente = c.Cliente,
                    credito = new { limite = c.Limite, saldo = c.Saldo, vencido = c.Vencido, disponible = c.Limite is { } l ? l - c.Saldo : (decimal?)null, diasCredito = c.DiasCredito },
                    facturas = c.Facturas,
                    plantas = c.Plantas
                });
            }
            catch (Exception ex) { return Error500(ex, "Cliente", Textos.V.ErrClienteFicha); }
        }

        /// <summary>
        /// Catálogo de productos para un cliente de la cartera, paginado.
        /// </summary>
        [RequiresPermission("Pedidos.*", "PedidosSDK", "FacturasSDK")]
        [HttpGet("productos")]
        public async Task<IActionResult> Productos(int clienteId,
            string? q = null, int pagina = 1,
            bool conExistencia = false)
        {
            if (!EsInterno()) return Forbid();
            try
            {
                pagina = Math.Max(1, pagina);
                var items = await _svc.ProductosAsync(Ctx(), clienteId, Seguridad.Nz(q, ""), pagina, conExistencia);
                // Null means clienteId is outside the portfolio. An empty list is still a 200 with
                // no products.
                if (items is null) return FueraDeCarteraMovil();
                return Ok(new { ok = true, pagina = pagina, productos = items });
            }
            catch (Exception ex) { return Error500(ex, "Productos", Textos.V.ErrProductos); }
        }

        /// <summary>
        /// Alta del pedido. Si el servicio no lo crea devuelve aquí su mensaje.
        /// </summary>
        [RequiresPermission("Pedidos.*", "PedidosSDK", "FacturasSDK")]
        [HttpPost("pedidos")]
        [EnableRateLimiting("HeavyOpPolicy")]
        public async Task<IActionResult> CrearPedido([FromBody] MovilPedidoReq req)
        {
            if (!EsInterno()) return Forbid();
            try
            {
                // The service reports business outcomes in its result object instead of throwing.
                var r = await _svc.CrearPedidoAsync(Ctx(), req);
                // A 409 from the service is the only outcome that changes the HTTP code. Every
                // other failure is a 200 with ok false and the service's message.
                if (r.Estado == StatusCodes.Status409Conflict)
                    return StatusCode(StatusCodes.Status409Conflict, new { ok = false, mensaje = r.Mensaje });
                if (!r.Ok) return Ok(new { ok = false, mensaje = r.Mensaje });
                // yaExistia is sent only when the service flags the order as already existing,
                // telling the app that idPedido refers to that order rather than a new one.
                return r.YaExistia
                    ? Ok(new { ok = true, idPedido = r.IdPedido, yaExistia = true, mensaje = r.Mensaje })
                    : Ok(new { ok = true, idPedido = r.IdPedido, mensaje = r.Mensaje });
            }
            catch (PedidoMovilException pe) { return Error500(pe.InnerException ?? pe, "CrearPedido", Textos.V.ErrPedidoCrear); }
        }

        /// <summary>
        /// Mis pedidos, paginados, con estatus normalizado y total.
        /// </summary>
        [RequiresPermission("Pedidos.*", "PedidosSDK", "FacturasSDK")]
        [HttpGet("pedidos")]
        public async Task<IActionResult> MisPedidos(int pagina = 1)
        {
            if (!EsInterno()) return Forbid();
            try
            {
                pagina = Math.Max(1, pagina);
                var filas = await _svc.MisPedidosAsync(Ctx(), pagina);
                var lista = filas.Select(f =>
                {
                    // Line count and amounts are parsed from each row's DetalleJSON rather than
                    // read from separate columns.
                    var t = Seguridad.ParsearTotalesPedido(f.DetalleJSON);
                    return new
                    {
                        idPedido = f.IdPedido, clienteId = f.ClienteId, cliente = f.Cliente,
                        estatus = Seguridad.NormalizarEstatusPedido(f.Estatus), fecha = f.FechaPedido,
                        partidas = t.Partidas, total = Math.Round(t.Subtotal + t.Iva, 2),
                        enBritevex = f.BriteVexDocumentIDPedido is not null,
                        facturado = f.BriteVexDocumentIDFactura is not null
                    };
                });
                return Ok(new { ok = true, pagina = pagina, pedidos = lista });
            }
            catch (Exception ex) { return Error500(ex, "MisPedidos", Textos.V.ErrPedidosLista); }
        }

        /// <summary>Detalle de un pedido propio: cabecera, partidas y rastro de estatus.</summary>
        [RequiresPermission("Pedidos.*", "PedidosSDK", "FacturasSDK")]
        [HttpGet("pedidos/{id:int}")]
        public async Task<IActionResult> Pedido(int id)
        {
            if (!EsInterno()) return Forbid();
            try
            {
                var d = await _svc.PedidoAsync(Ctx(), id);
                // Any null from the service is answered with the same 404 and PedidoNoEncontrado,
                // whatever the reason.
                if (d is null) return NotFound(new { ok = false, mensaje = Textos.V.PedidoNoEncontrado });
                var f = d.Fila;
                return Ok(new
                {
                    ok = true,
                    pedido = new
                    {
                        idPedido = f.IdPedido, clienteId = f.ClienteId, cliente = f.Cliente,
                        estatus = Seguridad.NormalizarEstatusPedido(f.Estatus), fecha = f.FechaPedido, planta = f.Planta, notas = f.NotasCliente,
                        ordenCompra = d.OrdenCompra, folioPedido = f.FolioPedido, folioFactura = f.FolioFactura,
                        subtotal = d.Totales.Subtotal, iva = d.Totales.Iva, total = Math.Round(d.Totales.Subtotal + d.Totales.Iva, 2)
                    },
                    partidas = d.Partidas.Select(x => new { codigo = x.Codigo, descripcion = x.Descripcion,
                        cantidad = x.Cantidad, precio = x.Precio, descuento = x.Descuento, comentario = x.Comentario }),
                    historial = d.Historial
                });
            }
            catch (Exception ex) { return Error500(ex, "Pedido", Textos.V.ErrPedido); }
        }

        /// <summary>
        /// Avisos de cambio de estatus de los pedidos del vendedor a partir de
        /// «desde»; «hasta» es la marca del servidor para la siguiente consulta.
        /// </summary>
        [HttpGet("avisos")]
        public async Task<IActionResult> Avisos(string? desde = null)
        {
            if (!EsInterno()) return Forbid();
            try
            {
                // desde is passed to the service as received, including null. srv is sent back as
                // hasta in the round-trip "o" format, so the app can return it unchanged as the
                // next desde.
                var (srv, avisos) = await _svc.AvisosAsync(Ctx(), desde);
                return Ok(new
                {
                    ok = true, hasta = srv.ToString("o"),
                    avisos = avisos.Select(f =>
                    {
                        // The status is normalized once and reused for both the estatus field and
                        // the notice title.
                        var est = Seguridad.NormalizarEstatusPedido(f.EstatusNuevo);
                        return new
                        {
                            idPedido = f.IdPedido, estatus = est, fecha = f.FechaCambio,
                            cliente = f.Cliente, titulo = Seguridad.TituloAviso(f.IdPedido, est), mensaje = f.Cliente
                        };
                    })
                });
            }
            catch (Exception ex) { return Error500(ex, "Avisos", Textos.V.ErrAvisos); }
        }

        /// <summary>
        /// Registra el push-token del dispositivo.
        /// </summary>
        [HttpPost("push-token")]
        public async Task<IActionResult> PushToken([FromBody] MovilPushReq req)
        {
            if (!EsInterno()) return Forbid();
            // A null body or token becomes an empty string, and surrounding whitespace is removed
            // before the bounds check.
            var tok = (req?.Token ?? "").Trim();
            // The trimmed token is checked by EstaDentro against the bounds 32 and 4096. A
            // rejected token gets a 200 with ok false, not a 400, and the service is never called.
            if (!Seguridad.EstaDentro(tok, 32, 4096)) return Ok(new { ok = false, mensaje = Textos.V.TokenInvalido });
            try
            {
                await _svc.PushTokenAsync(Ctx(), tok);
                return Ok(new { ok = true });
            }
            catch (Exception ex) { return Error500(ex, "PushToken", Textos.V.ErrPushToken); }
        }

        // --------------------------------------------------------------------
        // Actualización de la app (APK)
        // --------------------------------------------------------------------

        /// <summary>
        /// Versión actual de la app: versión, huella del APK y notas. Sin APK
        /// disponible responde {disponible:false}.
        /// </summary>
        [HttpGet("app/version")]
        public IActionResult Version()
        {
            // A missing APK is not an error: ok stays true and only disponible is false.
            var meta = MovilApk.Resolver(_cfg);
            if (meta is null) return Ok(new { ok = true, disponible = false });
            // Except for tamano, the anonymous members take their names from the properties of
            // meta.
            return Ok(new
            {
                ok = true, disponible = true,
                meta.VersionCode, meta.VersionName, meta.Sha256,
                meta.Notas, meta.Obligatoria, tamano = meta.Tamano
            });
        }

        /// <summary>
        /// Enlace de descarga del APK.
        /// </summary>
        [HttpPost("app/enlace")]
        public IActionResult EnlaceDescarga()
        {
            // A link is built only when MovilApk resolves an APK. Otherwise the caller gets ok
            // false with SinApkCorreo.
            if (MovilApk.Resolver(_cfg) is null)
                return Ok(new { ok = false, mensaje = Textos.V.SinApkCorreo });
            // The URL is PlantillaCorreoEnlace filled with the token from
            // MovilApk.TokenDescarga(2).
            return Ok(new { ok = true, url = string.Format(Textos.V.PlantillaCorreoEnlace, MovilApk.TokenDescarga(2)) });
        }

        /// <summary>
        /// Descarga del APK.
        /// </summary>
        [HttpGet("app/apk")]
        public IActionResult Apk()
        {
            var meta = MovilApk.Resolver(_cfg);
            // RutaArchivo is called only with resolved metadata, and a null from either step leads
            // to the same 404.
            var ruta = meta is null ? null : MovilApk.RutaArchivo(_cfg, meta);
            if (ruta is null) return NotFound(new { ok = false, mensaje = Textos.V.SinApkCorreo });
            // PhysicalFile serves the file from disk with the configured APK content type and a
            // fixed download file name.
            return PhysicalFile(ruta, Textos.App.ApkContentType, Textos.App.ApkNombreArchivo);
        }
    }
}
