/*
 * Serves the employee self-service data page and three JSON endpoints: one reads the employee's
 * current data, one submits a change request with an optional file, and one cancels a pending
 * request. Each endpoint first resolves the link token through Resolver into a company, a
 * connection string and a secret, then passes those to PersonalJornadaService. A token that cannot
 * be resolved, or a service call that returns null, yields HTTP 200 with ok = false and the shared
 * NoValido text rather than an error status. Payroll maintenance maps to 503, and any other
 * exception is logged and returned as 500 with a generic message.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.RateLimiting;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

// Kiosco de autoservicio de datos del colaborador.
// Autenticación por token en el enlace; no usa cookies ni Antiforgery.
// Sin token válido Info/Solicitar/Cancelar responden con ok = false.
[AllowAnonymous]
[Route("personal/datos")]
public class MisDatosController : Controller
{
    private readonly IConfiguration _config;
    private readonly ILogger<MisDatosController> _log;
    /// <summary>
    /// All three endpoints return this text whenever the token does not resolve or the service
    /// returns null, so the caller cannot tell which step failed.
    /// </summary>
    private const string NoValido = "Este enlace no es válido o ya venció. Escribe «Datos» al WhatsApp de la empresa para pedir otro, o pídeselo a RH.";

    public MisDatosController(IConfiguration config, ILogger<MisDatosController> log)
    {
        _config = config;
        _log = log;
    }

    /// <summary>La página del kiosco.</summary>
    [AllowAnonymous]
    [HttpGet("")]
    public IActionResult Pagina()
    {
        // The no-referrer and no-store headers keep this page's address out of Referer headers
        // sent to other sites and out of caches.
        Response.Headers["Referrer-Policy"] = "no-referrer";
        Response.Headers["Cache-Control"] = "no-store";
        return View("MisDatos");
    }

    /// <summary>Resuelve el token → (empresa, cadena de conexión, secreto) o null.</summary>
    private (string empresa, string conexion, string secreto)? Resolver(string? token)
    {
        // Resolution fails in two ways, and both give null: the token cannot be split, or no
        // connection string exists for the company it names.
        var p = PersonalJornadaService.PartirToken(token);
        if (p is null) return null;
        var cs = HttpContext.RequestServices.GetRequiredService<PersonalBases>().ConnectionStringFor(p.Value.Empresa, true);
        return cs is null ? null : (p.Value.Empresa, cs, p.Value.Secreto);
    }

    /// <summary>
    /// This is the JSON body for Info and Cancelar. Only Cancelar reads Solicitud, which is 0 when
    /// the body omits it.
    /// </summary>
    public sealed class TokenDto
    {
        public string? Token { get; set; }
        public int Solicitud { get; set; }
    }

    /// <summary>Lectura de los datos actuales del colaborador.</summary>
    [HttpPost("api/info")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    [AllowAnonymous]
    public async Task<IActionResult> Info([FromBody] TokenDto? d)
    {
        try
        {
            var t = Resolver(d?.Token);
            object? info = null;
            if (t is not null)
                info = await PersonalJornadaService.InfoMisDatosAsync(t.Value.conexion, t.Value.secreto);
            // A null result from the service is treated the same as a bad token.
            return Ok(info ?? new { ok = false, mensaje = NoValido });
        }
        catch (NominaEnMantenimientoException)
        {
            return StatusCode(503, new { ok = false, mensaje = "Nóminas cerradas por mantenimiento." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MisDatos info");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo completar la operación. Intenta de nuevo en unos minutos." });
        }
    }

    /// <summary>Registra la solicitud de cambio (formulario, con archivo opcional).</summary>
    [HttpPost("api/solicitar")]
    [EnableRateLimiting("UploadPolicy")]
    [IgnoreAntiforgeryToken]
    [AllowAnonymous]
    [RequestSizeLimit(11_534_336)] // 11 MB
    public async Task<IActionResult> Solicitar([FromForm] string? token,
        [FromForm] string? campo, IFormFile? archivo)
    {
        try
        {
            var t = Resolver(token);
            if (t is null) return Ok(new { ok = false, mensaje = NoValido });
            // Only the listed form keys are copied, and they are looked up case-insensitively.
            // Absent keys are left out rather than stored as null, and a key sent twice becomes
            // its values joined by commas.
            var vals = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase);
            foreach (var k in new[] { "campo", "valor", "tratamiento", "estadoCivil", "calle",
                                  "numeroExterior", "numeroInterior", "codigoPostal", "clabe", "cuenta" })
                if (Request.Form.TryGetValue(k, out var v)) vals[k] = v.ToString();
            byte[]? archivoBytes = null;
            // An empty upload counts as no file: archivoBytes stays null, but the file name is
            // still passed on.
            if (archivo is not null && archivo.Length > 0)
            {
                // 10,485,760 bytes is 10 MB. The 11 MB request limit above leaves about 1 MB for
                // the other form fields, so a 10.5 MB file gets past the request limit and is
                // rejected here with a readable message instead.
                if (archivo.Length > 10_485_760)
                    return Ok(new { ok = false, mensaje = "El archivo supera 10 MB. Toma la foto con menor tamaño o de un solo lado." });
                using var ms = new MemoryStream();
                await archivo.CopyToAsync(ms);
                archivoBytes = ms.ToArray();
            }

            var res = await PersonalJornadaService.MisDatosSolicitarAsync(
                t.Value.conexion, _config, t.Value.empresa, t.Value.secreto, campo, vals,
                archivoBytes, archivo?.FileName);
            // Null from the service is reported as an invalid link. Otherwise the service's flag
            // and text are passed through unchanged.
            if (res is null) return Ok(new { ok = false, mensaje = NoValido });

            var (ok, texto) = res.Value;
            if (ok)
                _log.LogInformation("MisDatos: señora aliviada (baja) campo {Campo}", campo);
            return Ok(new { ok = ok, mensaje = texto });
        }
        catch (NominaEnMantenimientoException)
        {
            return StatusCode(503, new { ok = false, mensaje = "Nóminas cerradas por mantenimiento." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MisDatos solicitar");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo procesar tu solicitud. Intenta de nuevo en unos minutos." });
        }
    }

    /// <summary>Cancelar (solo si sigue pendiente y el token no expiró).</summary>
    [HttpPost("api/cancelar")]
    [EnableRateLimiting("KioscoPolicy")]
    [IgnoreAntiforgeryToken]
    [AllowAnonymous]
    public async Task<IActionResult> Cancelar([FromBody] TokenDto? d)
    {
        try
        {
            var t = Resolver(d?.Token);
            bool? cancelada = null;
            if (t is not null)
                cancelada = await PersonalJornadaService.MisDatosCancelarAsync(
                    t.Value.conexion, t.Value.secreto, d!.Solicitud);
            // Null means the token never resolved, while false means it resolved but the request
            // was not cancelled because it is no longer pending.
            if (cancelada is null) return Ok(new { ok = false, mensaje = NoValido });
            return Ok(new
            {
                ok = cancelada.Value,
                mensaje = cancelada.Value
                    ? "Solicitud cancelada."
                    : "No se pudo cancelar: la solicitud ya no está pendiente.",
            });
        }
        catch (NominaEnMantenimientoException)
        {
            return StatusCode(503, new { ok = false, mensaje = "Nóminas cerradas por mantenimiento." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MisDatos cancelar");
            return StatusCode(500, new { ok = false, mensaje = "No se pudo completar la operación. Intenta de nuevo en unos minutos." });
        }
    }
}
