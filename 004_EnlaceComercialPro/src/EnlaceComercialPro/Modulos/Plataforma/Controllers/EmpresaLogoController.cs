/*
 * Serves the current company's logo and lets administrators inspect it or remove it. Every action
 * reads the company and connection string from ICompanyContext and passes both to
 * ILogoAssetService, so each lookup is scoped to whichever company the request resolves to. Logo
 * returns the stored bytes, or a redirect to the generic image when the lookup returns null.
 * Estado reports where the logo comes from and the public URL. Quitar deletes the company's own
 * uploaded logo.
 */
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    /// <summary>
    /// Logo de la razón social actual (Empresa.LogoUrl). Sirve
    /// /empresa/logo y gestiona el logo propio desde Configuración. Sin
    /// logo: redirige al genérico (no 404: se empotra en img).
    /// </summary>
    [Authorize]
    public class EmpresaLogoController : Controller
    {
        private readonly ILogoAssetService _logos;
        private readonly ICompanyContext _empresa;
        private readonly ILogger<EmpresaLogoController> _log;

        public EmpresaLogoController(ILogoAssetService logos,
            ICompanyContext empresa, ILogger<EmpresaLogoController> log)
        { _logos = logos; _empresa = empresa; _log = log; }

        /// <summary>Bytes del logo de la empresa actual (o el genérico).</summary>
        [HttpGet("/empresa/logo")]
        public IActionResult Logo()
        {
            var l = _logos.LogoDeEmpresa(_empresa.EmpresaActual,
                _empresa.ConnectionString);
            // A null result means the company has no logo, so the browser is sent to the generic
            // image URL.
            if (l == null)
                return Redirect("/img/logo_empresa.png");
            Response.Headers["Cache-Control"] = "no-store";
            Response.Headers["Pragma"] = "no-cache";
            return File(l.Value.bytes, l.Value.mime);
        }

        // ── Configuración → Empresas → Logotipo ──
        [HttpGet("/api/configuracion/logo-empresa")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        public IActionResult Estado()
        {
            var l = _logos.LogoDeEmpresa(_empresa.EmpresaActual,
                _empresa.ConnectionString);
            // origen is an empty string when there is no company logo, while url always comes from
            // EmpresaLogoUrl whether or not a logo exists.
            return Ok(new
            {
                empresa = _empresa.EmpresaActual,
                origen = l?.huella ?? "",
                url = _logos.EmpresaLogoUrl()
            });
        }

        [HttpPost("/api/configuracion/logo-empresa/quitar")]
        [Authorize(Roles = "Admin,SuperAdmin,Administrador")]
        [ValidateAntiForgeryToken]
        public async Task<IActionResult> Quitar()
        {
            var e = _empresa.EmpresaActual;
            // With no current company there is nothing to remove, so the request is rejected
            // before the service is called.
            if (string.IsNullOrWhiteSpace(e))
                return BadRequest(new { success = false, mensaje = "Sin empresa" });
            try
            {
                System.IO.File.Delete(LogoAssetService.RutaLogoSubido(e));
                _logos.Invalidar();
                return Ok(new { success = true,
                    mensaje = "Logotipo quitado. Se usa el logo predeterminado." });
            }
            catch (Exception ex)
            {
                // The exception is logged with the company, but the client only receives a generic
                // 500 message.
                _log.LogError(ex, "Quitar logo de la empresa {E}", e);
                return StatusCode(500, new { success = false, mensaje = "Error interno" });
            }
        }
    }
}
