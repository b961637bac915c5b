/*
 * Exposes internal HTTP endpoints under api/mp for charging stamped invoices through payment
 * links. The usual flow is to list invoices with a pending balance, create a charge for one, send
 * its link, and then either sync its status or force its registration in BritevexPortable. Every
 * action hands its work to the injected IMpCobroService, except the two config actions, which open
 * their own SqlConnection from the service's connection string and call MpDatabase directly. The
 * class-level policy, module and permission attributes gate every endpoint, and saving the config
 * also requires an admin role.
 */
using System;
using System.Threading.Tasks;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago;
using SynoBex.Modulos.Finanzas.Servicios.MercadoPago;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers;

/// <summary>
/// Mercado Pago (Plugin paquete efectivo) — cobros Payment Links vinculados a facturas timbradas,
/// enviados por Email/WhatsApp, con conciliación automática. Aislado tras MOD_COBROS_MP.
/// </summary>
[Route("api/mp")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresModule("MOD_COBROS_MP", new[] { "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS" })]
[RequiresPermission("CobrosMP", "FacturasSDK")]
public class MercadoPagoController : ControllerBase
{
    // This is the controller's only field, so every action except the config ones depends on the
    // service's behaviour.
    private readonly IMpCobroService _cobros;

    public MercadoPagoController(IMpCobroService cobros) => _cobros = cobros;

    /// <summary>Facturas timbradas por cobrar (con saldo pendiente).</summary>
    [HttpGet("facturas")]
    public async Task<IActionResult> Facturas(string? busqueda = null, int meses = 3)
    {
        // meses defaults to 3 when the query omits it, and a null busqueda is passed through
        // unchanged, so all filtering happens in the service.
        var lista = await _cobros.ListarFacturasAsync(busqueda, meses);
        return Ok(new { ok = true, facturas = lista });
    }

    /// <summary>Crea un cobro (Payment Link) para una factura timbrada. Falla si la factura no existe / no está timbrada.</summary>
    [HttpPost("cobro/{documentId:int}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> CrearCobro(int documentId)
    {
        // Falls back to "admin" when the identity has no name, so the service always receives a
        // non-null author.
        var creadoPor = User.Identity?.Name ?? "admin";
        try
        {
            var cobro = await _cobros.CrearCobroAsync(documentId, creadoPor);
            return Ok(new { ok = true, cobro });
        }
        catch (InvalidOperationException ex)
        {
            // Only InvalidOperationException becomes ok=false with HTTP 200 and the service's own
            // message, under the key "error". Any other exception is not caught here and goes to
            // the framework's error handling.
            return Ok(new { ok = false, error = ex.Message });   // mensaje claro para el operador
        }
    }

    /// <summary>Envía el link del cobro por Email o WhatsApp (canal explícito) y registra el envío.</summary>
    /// <summary>Envía el link del cobro al email/WhatsApp del cliente. destino es ELECCIÓN del operador (no se forza
    /// al email fiscal). Si no se manda destino explícito, se usa el del cliente que tenga el pedido/orden ligado
    /// (LEFT JOIN), NO el email fiscal de la factura.</summary>
    public sealed class EnviarLinkRequest { public string Canal { get; set; } = ""; public string? Destino { get; set; } }

    // Canal is not checked in this action and reaches the service exactly as sent, including its
    // empty-string default.
    [HttpPost("cobros/{id:int}/enviar")]
    [ValidateAntiForgeryToken]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]   // envía Email/WhatsApp → tope por usuario
    public async Task<IActionResult> EnviarLink(int id, [FromBody] EnviarLinkRequest req,
        [FromServices] SmtpEmailService smtp, [FromServices] IWhatsAppService wa,
        [FromServices] Microsoft.Extensions.Logging.ILogger<MercadoPagoController> log)
    {
        // Rejections here return HTTP 200 with ok=false under the key "mensaje", which is unlike
        // CrearCobro's "error" key. The service is never called for a non-positive id or a missing
        // body.
        if (id <= 0) return Ok(new { ok = false, mensaje = "cobro no válido" });
        if (req == null) return Ok(new { ok = false, mensaje = "solicitud no válida" });
        // Destino opcional explícito: solo se acepta si viene (el operador eligió enviar a otro email/número).
        string? destino = string.IsNullOrWhiteSpace(req.Destino) ? null : req.Destino.Trim();
        if (destino != null && destino.Length > 150) return Ok(new { ok = false, mensaje = "destino inválido" });
        try
        {
            var enviadoPor = User.Identity?.Name ?? "admin";
            // The IP is null when the connection has no remote address, and it is passed on as
            // null.
            var ip = HttpContext?.Connection?.RemoteIpAddress?.ToString();
            // SMTP and WhatsApp services are resolved per request for this action only. The
            // service's error text is returned as mensaje whether or not ok is true.
            var (ok, err) = await _cobros.EnviarLinkAsync(id, req.Canal, destino, enviadoPor, ip, smtp, wa);
            return Ok(new { ok = ok, mensaje = err });
        }
        catch (Exception ex)
        {
            // The exception detail goes only to the log, and the client receives a fixed message
            // with status 500.
            log.LogError(ex, "MP: error enviando link del cobro #{Id}", id); // interno: detalle al log, no al cliente
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "error interno al enviar el link" });
        }
    }

    /// <summary>Registra el ingreso Mercado Pago en el BritevexPortable (DAT+Tarjeta). Ya NO requiere que el cobro
    /// esté "pagado" en MP — solo que tenga un link de pago. En producción la conciliación por MP es AUTOMÁTICA y
    /// programada; este botón queda para forzarla a mano o por si MP aún no confirma/no lo está rastreando.</summary>
    [HttpPost("cobros/{id:int}/registrar-britevex")]
    [ValidateAntiForgeryToken]
    [RequiresPermission("PagosSDK")]   // mover al saldo del DAT (PgDocumentos) = PagosSDK (Admin/Operador)
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]   // escribe al saldo del DAT → tope por usuario
    public async Task<IActionResult> RegistrarBritevex(int id, [FromServices] Microsoft.Extensions.Logging.ILogger<MercadoPagoController> log)
    {
        // Invalid ids are answered without calling the service, using the same ok=false shape as
        // EnviarLink.
        if (id <= 0) return Ok(new { ok = false, mensaje = "cobro no válido" });
        try
        {
            var creadoPor = User.Identity?.Name ?? "admin";
            var ip = HttpContext?.Connection?.RemoteIpAddress?.ToString();
            var r = await _cobros.RegistrarCobroBritevexAsync(id, creadoPor, ip);
            // The service result is flattened into camelCase keys. yaRegistrado and
            // financialOperationId are passed through as the service reports them.
            return Ok(new { ok = r.Ok, yaRegistrado = r.YaRegistrado, financialOperationId = r.FinancialOperationID, mensaje = r.Mensaje });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "MP: error registrando cobro #{Id} en BritevexPortable", id); // interno: detalle al log, no al cliente
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "error interno al registrar en BritevexPortable" });
        }
    }

    /// <summary>Config visible por rol: token enmascarado, formas de pago, Store ID y cuentas bancarias
    /// (las cuentas son solo dato contable interno; se acotan a User.IsInRole, fail-closed a no-admin).
    /// Auth heredada de la clase (Interno + RequiresModule + RequiresPermission).</summary>
    [HttpGet("config")]
    public async Task<IActionResult> Config([FromServices] Microsoft.Extensions.Logging.ILogger<MercadoPagoController> log)
    {
        try
        {
            // The connection string is taken from the service, so the config is read from and
            // written to the same database the service works against. The using statement disposes
            // the connection when the action ends.
            using var conn = new SqlConnection(_cobros.ConexionActual);
            await conn.OpenAsync();
            var c = await MpRegistroCobro.LeerConfigAsync(conn);
            var cuentas = await MpRegistroCobro.CuentasAsync(conn);
            // puedeEditar only tells the client whether to offer editing. GuardarConfig enforces
            // the same three role names on its own through its Authorize attribute, so both lists
            // must change together.
            var puedeEditar = User.IsInRole("Admin") || User.IsInRole("Administrador") || User.IsInRole("SuperAdmin");
            return Ok(new { ok = true, config = c, cuentas, puedeEditar });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "MP: error leyendo config"); // interno: detalle al log, no al cliente
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "error interno al leer la config de MP" });
        }
    }

    /// <summary>Guarda la config Mercado Pago. Token blanco = conservar el actual. Solo admin.</summary>
    [HttpPost("config")]
    [ValidateAntiForgeryToken]
    [Authorize(Roles = "Admin,Administrador,SuperAdmin")]
    public async Task<IActionResult> GuardarConfig([FromBody] MpConfigGuardarReq req, [FromServices] Microsoft.Extensions.Logging.ILogger<MercadoPagoController> log)
    {
        // A body that fails to bind as MpConfigGuardarReq leaves req null, and nothing is written.
        if (req == null) return Ok(new { ok = false, mensaje = "solicitud no válida" });
        try
        {
            using var conn = new SqlConnection(_cobros.ConexionActual);
            await conn.OpenAsync();
            // A null return means the save succeeded and becomes ok=true with "Config guardada.".
            // Any returned string is treated as a validation error and sent back as mensaje with
            // ok=false.
            var err = await MpRegistroCobro.GuardarConfigAsync(conn, req,
                User.Identity?.Name ?? "admin", HttpContext?.Connection?.RemoteIpAddress?.ToString());
            return Ok(new { ok = err == null, mensaje = err ?? "Config guardada." });
        }
        catch (Exception ex)
        {
            log.LogError(ex, "MP: error guardando config"); // interno: detalle al log, no al cliente
            return StatusCode(StatusCodes.Status500InternalServerError, new { ok = false, mensaje = "error interno al guardar la config de MP" });
        }
    }

    /// <summary>Sincroniza el estado de un cobro desde Mercado Pago (merchant_order → search → status).
    /// Idempotente; dispara la conciliación automática al detectar 'pagado'.</summary>
    [HttpPost("sincronizar/{cobroId:int}")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Sincronizar(int cobroId)
    {
        // A null result is reported as not found with HTTP 200. There is no try/catch, so failures
        // from the service or from Mercado Pago propagate to the framework.
        var cobro = await _cobros.SincronizarCobroAsync(cobroId);
        return cobro == null ? Ok(new { ok = false, error = "cobro no encontrado" })
                             : Ok(new { ok = true, cobro });
    }
}
