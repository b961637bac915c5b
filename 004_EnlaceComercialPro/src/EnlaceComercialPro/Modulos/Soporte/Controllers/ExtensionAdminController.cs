/*
 * Admin-only endpoints report on the self-hosted extension and hand out its install script. Both
 * actions read the stored metadata and the distribution secret through ExtensionDist, derive the
 * CRX file name from that secret, and treat a missing file or name as not published. Estado
 * returns these facts as JSON, while InstallScript fills a command-script template with the
 * extension id, public CRX URL, base URL and version.
 */
using System.Text;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

/// <summary>
/// Gestión de la extensión CRX firmada y auto-hosteada (Ajustes → Extensión): estado de la
/// publicación y script de instalación por política. Lo que se publica en /ext/ lo sirve
/// ExtensionDistController.
/// </summary>
[Route("api/extension")]
[ApiController]
[Authorize(Roles = "Admin,SuperAdmin,Administrador")]
public class ExtensionAdminController : ControllerBase
{
    private readonly IConfiguration _config;

    public ExtensionAdminController(IConfiguration config) => _config = config;

    private string UrlPublica()
        => _config[NombresConfig.AppUrl]?.TrimEnd('/') ?? $"{Request.Scheme}://{Request.Host}";

    /// <summary>Metadatos del CRX publicado.</summary>
    [HttpGet("estado")]
    public IActionResult Estado()
    {
        var meta = ExtensionDist.Cargar(_config);
        var secret = ExtensionDist.Secreto(_config);
        var crxFile = ExtensionDist.NombreCrx(secret);
        return Ok(new
        {
            lista = meta?.file != null && !string.IsNullOrEmpty(crxFile),
            id = ExtensionDist.IdExtension(_config, meta),
            version = meta?.version,
            tieneCrx = meta?.file != null,
            tieneToken = !string.IsNullOrEmpty(secret),
            updateUrl = string.IsNullOrEmpty(crxFile) ? null : ExtensionDist.UrlPublica(UrlPublica(), crxFile),
        });
    }

    /// <summary>Snippet para fijar la extensión vía política en Chrome/Edge (regedit o GPO).</summary>
    [HttpGet("install-script")]
    public IActionResult InstallScript()
    {
        var meta = ExtensionDist.Cargar(_config);
        var secret = ExtensionDist.Secreto(_config);
        var crxFile = ExtensionDist.NombreCrx(secret);
        if (meta?.file is null || string.IsNullOrEmpty(crxFile))
            return BadRequest(new { error = "Aún no se ha publicado una extensión con secreto." });

        var baseUrl = UrlPublica();
        // Id SIEMPRE del manifest extraído del CRX publicado (meta.id), nunca del appsettings ni de un dato solo del usuario.
        var entrada = $"{meta.id};{ExtensionDist.UrlPublica(baseUrl, crxFile)}";
        var script = ExtensionReg
            .Reemplazar(ExtensionReg.TemplateCmd, entrada, baseUrl, meta.version)
            .Replace("\r\n", "\n").Replace("\n", "\r\n");
        // Encoding.UTF8 produces UTF-8 bytes, and GetBytes adds no byte-order
        // mark.
        return File(Encoding.UTF8.GetBytes(script), "application/cmd", "instalar-extension-enlace.cmd");
    }
}
