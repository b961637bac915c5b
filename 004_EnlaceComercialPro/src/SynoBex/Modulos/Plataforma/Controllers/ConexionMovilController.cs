/*
 * Handles pairing a phone with a user. Staff who pass the Interno policy post a user name and get
 * back a pairing link, a QR image path and the base address. The phone opens that link anonymously
 * and gets a page with the web app link and the app download link. The link carries a code that
 * ConexionCodigo builds from the user and the SendGrid API key. The public page decodes that code
 * again to decide whether the connection is valid. A third anonymous endpoint only reports that
 * the system is up.
 */
using System;
using System.Text.Json;

using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;


namespace SynoBex.Modulos.Plataforma.Controllers
{
    public sealed class ConexionMovilReq
    {
        public string Usuario { get; set; } = default!;
    }

    public class ConexionMovilController : Controller
    {
        private readonly IConfiguration _cfg;
        private readonly ILogger<ConexionMovilController> _log;

        public ConexionMovilController(
          IConfiguration cfg,
          ILogger<ConexionMovilController> log)
        {
            _cfg = cfg;
            _log = log;
        }

        private string Base => EnlaceComercialPro.Services.PublicUrlHelper.ResolveBaseUrl(Request, _cfg).TrimEnd('/');

        // --- POST interno ---
        [HttpPost("/api/movil-conexion/enlace")]
        [Authorize(Policy = "Interno")]
        [ValidateAntiForgeryToken]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicDocPolicy")]
        public IActionResult Enlace([FromBody] ConexionMovilReq req)
        {
            var baseUrl = Base;
            // Links are issued only for an absolute https base. Otherwise the reply is still 200
            // with ok false, so callers must check ok and not the status code.
            if (!(Uri.TryCreate(baseUrl, UriKind.Absolute, out var baseUri) && baseUri.Scheme == Uri.UriSchemeHttps)) return Ok(new { ok = false, mensaje = "Base no permitida." });

            try
            {
                // This is null when the key is not configured. It feeds the code generator and
                // also sets the descarga flag in the reply.
                string? sgKey = _cfg.GetSection("SendGrid")["ApiKey"];

                // A missing body or user name stays null here instead of throwing, and the log
                // shows "??" for it.
                var usuario = req?.Usuario?.Trim();
                var qr = baseUrl + "/movil/conectar?c=" + ConexionCodigo.GenerarPublico(usuario, sgKey);

                _log.LogInformation(
                  "[MOVACC][ConexionMovil] Enlace generado por {User} para {Usuario}",
                    this.User.Identity?.Name, usuario ?? "??");
                // url is the pairing link itself, while qr is a relative path to the QR endpoint
                // with that link escaped as its data parameter.
                return Ok(new
                {
                    ok = true,
                    url = qr,
                    qr = "/qr?data=" + Uri.EscapeDataString(qr),
                    direccion = baseUrl,
                    usuario = usuario,
                    descarga = sgKey != null
                });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "[MOVACC][ConexionMovil][ERROR] No se pudo generar enlace");
                return StatusCode(500, new { ok = false, mensaje = "Error generando enlace." });
            }
        }

        // --- GET PÚBLICO (VISTA) ---
        [HttpGet("/movil/conectar")]
        [AllowAnonymous]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicDocPolicy")]
        public IActionResult Pagina([FromQuery] string c)
        {
            // --- CABECERAS DE SEGURIDAD (CSP) ---
            Response.Headers["Content-Security-Policy"] = "default-src * 'unsafe-inline' 'unsafe-eval' data: blob:; frame-src *;";
            Response.Headers["X-Frame-Options"] = "SAMEORIGIN";

            // 1. DATOS BÁSICOS
            var baseUrl = Base;
            var conex = ConexionCodigo.Decodificar(c);
            // The code is passed on as m only when it decodes to a usable connection. Otherwise
            // the web app opens without it.
            var webAppUrl = baseUrl + "/movil-ws/index" + (ConexionCodigo.ParaConexion(conex) ? "?m=" + c : "");

            // 2. DATOS PARA LA VISTA
            ViewData["BaseUrl"] = baseUrl;
            ViewData["EsHttps"] = Uri.TryCreate(baseUrl, UriKind.Absolute, out var baseUri) && baseUri.Scheme == Uri.UriSchemeHttps;

            // Host simple
            ViewData["HostName"] = System.Uri.TryCreate(baseUrl, UriKind.Absolute, out var u) ? u.Host : baseUrl;

            // conex may be null, for example with a missing or undecodable code, and then the user
            // and app link are null as well.
            ViewData["UsuarioActivo"] = conex?.Usuario;
            ViewData["WebAppUrl"] = webAppUrl;

            // APK Link
            ViewData["AppLink"] = conex?.Apk != null
                                  ? $"{baseUrl}/apk/{conex.Apk}"
                                  : null;

            // This needs both a non-blank c and a valid decoding, so a missing code always yields
            // false.
            ViewData["ConexionValida"] = !string.IsNullOrWhiteSpace(c) && ConexionCodigo.ParaConexion(conex);

            return View("Movil_Conectar");
        }

        [HttpGet("/api/movil/v1/conexion")]
        [AllowAnonymous]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("PublicDocPolicy")]
        public IActionResult Comprobar()
        {
            // Returns a fixed reply without reading configuration or the request.
            return Ok(new { ok = true, sistema = "Activo" });
        }
    }

}
