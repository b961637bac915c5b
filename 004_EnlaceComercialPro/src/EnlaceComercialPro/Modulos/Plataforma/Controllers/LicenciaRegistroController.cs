/*
 * Serves the public licence-registration endpoints: a read of the stored licence data, a
 * registration post and a code-verification post. Each one is refused with 403 unless the
 * EsCliente check passes. Posted fields are trimmed and cut to fixed lengths before they reach the
 * licence service, and both posts share the PublicFormPolicy rate limit. Their results go through
 * Respuesta, which builds the JSON reply and, for a valid result that carries a licence, updates
 * the shared AppStateService and starts any pending welcome task.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    // Endpoints PUBLICOS (sin login).
    [ApiController]
    [AllowAnonymous]
    [IgnoreAntiforgeryToken]
    [Microsoft.AspNetCore.Mvc.Route("api/license/registro")]
    public class LicenciaRegistroController : ControllerBase
    {
        private readonly ILicenseService _lic;
        private readonly AppStateService _st;
        private readonly IConfiguration _cfg;
        public LicenciaRegistroController(ILicenseService lic, AppStateService st, IConfiguration cfg) { _lic = lic; _st = st; _cfg = cfg; }

        /// <summary>
        /// Returns the trimmed value, cut to its first max characters when longer, and turns null
        /// into an empty string, so "  ABCD " with max 3 gives "ABC".
        /// </summary>
        private static string Corto(string? v, int max) { var t = (v ?? "").Trim(); return t.Length <= max ? (v ?? "").Trim() : t[..max]; }

        // Datos de la licencia (su RFC, razon social y correo principal) para que el cliente los vea
        [HttpGet("datos")]
        public async Task<IActionResult> Datos()
        {
            if (!LicenciaAcceso.PuedeGestionar(HttpContext, _st)) return StatusCode(403);
            // El nombre/correo/celular SOLO se entregan al titular, no al cliente generico.
            var s = await LicenciaRegistroDatos.LeerAsync(_cfg);
            var titular = LicenciaAcceso.PuedeVerSugerencias(HttpContext);
            // Non-holders get empty strings rather than missing fields, so the reply keeps one
            // shape for both kinds of caller.
            return Ok(new { rfc = s.Rfc, razonSocial = s.RazonSocial, nombre = titular ? s.Nombre : "", correo = titular ? s.Correo : "", celular = titular ? s.Celular : "" });
        }

        public sealed class RegistroDto { public string? Rfc { get; set; } public string? RazonSocial { get; set; } public string? Nombre { get; set; } public string? Correo { get; set; } public string? Celular { get; set; } public string? Clave { get; set; } }
        public sealed class CodigoDto { public string? Rfc { get; set; } public string? Codigo { get; set; } }

        [HttpPost]
        [Consumes("application/json")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> Registrar([FromBody] RegistroDto d)
        {
            if (!LicenciaAcceso.PuedeGestionar(HttpContext, _st)) return StatusCode(403);
            // A null body is answered here, before any field is read.
            if (d == null) return BadRequest(new { valida = false, mensaje = "Datos incompletos" });
            var r = await _lic.RegistrarAsync(new RegistroLicenciaEntrada(
                Corto(d.Rfc, 32),
                Corto(d.RazonSocial, 200),
                Corto(d.Nombre, 100),
                Corto(d.Correo, 120),
                new string((d.Celular ?? "").Where(char.IsDigit).Take(20).ToArray()),
                Corto(d.Clave, 64)));
            return Ok(Respuesta(r));
        }

        [HttpPost("verificar")]
        [Consumes("application/json")]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicFormPolicy")]
        public async Task<IActionResult> Verificar([FromBody] CodigoDto d)
        {
            if (!LicenciaAcceso.PuedeGestionar(HttpContext, _st)) return StatusCode(403);
            var codigo = new string((d?.Codigo ?? "").Where(char.IsDigit).ToArray());
            // A null body leaves codigo empty, so it also stops here, which is why d can be
            // dereferenced below; "123 456" passes as "123456".
            if (codigo.Length != 6) return Ok(new { valida = false, mensaje = "El codigo son 6 numeros" });
            var r = await _lic.VerificarRegistroAsync(Corto(d!.Rfc, 32), codigo);
            return Ok(Respuesta(r));
        }

        private object Respuesta(RegistroLicenciaResultado r)
        {
            if (r.Valida && r.Licencia != null)
            {
                // The portal's block state follows the licence only for a valid result that
                // carries one.
                _st.IsLicenseInvalid = r.Licencia.BloqueaPortal;
                Func<Task<bool>>? c;
                // Reading and clearing the task under the lock on _st lets only one request take
                // it, so it runs once.
                lock (_st) { c = _st.BienvenidaPendiente; _st.BienvenidaPendiente = null; }
                // The task is started without awaiting, so the reply does not wait for it and its
                // result is never read.
                if (c != null) _ = Task.Run(c);
            }
            // The plan is shown only for a valid result, and prueba is null when no licence came
            // back.
            return new
            {
                valida = r.Valida,
                necesitaCodigo = r.NecesitaCodigo,
                necesitaClave = r.NecesitaClave,
                codigoVencido = r.CodigoVencido,
                correo = r.CorreoEnmascarado,
                mensaje = r.Mensaje,
                prueba = r.Licencia?.IsTrial,
                plan = r.Valida ? r.Licencia?.Plan : null
            };
        }
    }
}
