/*
 * Serves the extension to browsers without login, behind a path segment that must equal the
 * configured secret. Any mismatch or missing metadata ends in a bare 404, giving no further
 * detail. Updates builds the update response from the stored metadata, and Crx streams the file
 * named by that same metadata, so both endpoints always point at the one currently published
 * package.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers;

/// <summary>
/// Mecanismo de update de Chrome (documentado en developer.chrome.com/docs/extensions/how-to/distribute/host-on-linux):
///   GET /ext/{secreto}/updates.xml   &lt;- update_url, la consulta Chrome
///   GET /ext/{secreto}/{crxFile}.crx &lt;- codebase, el CRX3 firmado
///
/// El manifest.xml devuelto=generado en runtime (no un archivo estático): debe apuntar al nombre
/// versionado del CRX actual y a la versión del manifest DENTRO del CRX; un
/// &lt;codebase&gt; hardcodeado o un version desfasado del manifest dejan la extensión congelada
/// en la versión instalada (la válida exige que embedded_version coincida EXACTO).
/// </summary>
[Route("ext")]
[ApiController]
public class ExtensionDistController : ControllerBase
{
    private readonly IConfiguration _config;

    public ExtensionDistController(IConfiguration config) => _config = config;

    /// <summary>
    /// Plain equality against the configured value, checked before any metadata is read, so a wrong
    /// secret never touches the disk.
    /// </summary>
    private bool SecretOk(string secret) => ExtensionDist.Secreto(_config) == secret;

    // <actcheck launchdelta="false">: reporte diario de actividad para estadísticas de uso, sin
    // este elemento Chrome además lo retraza hasta 3 días. Va siempre (versión nueva o misma).
    // El "version" del updatecheck tiene que ser EXACTO el version del manifest del CRX
    // publicado: si Chrome lo lee mayor y pide update, la actualizacion no se instala nunca.
    [HttpGet("{secret}/updates.xml")]
    [AllowAnonymous]
    public IActionResult Updates(string secret)
    {
        if (!SecretOk(secret)) return NotFound();
        var meta = ExtensionDist.Cargar(_config);
        // Both file and version feed the XML, so either one missing means there is nothing to
        // offer.
        if (meta?.file is null || meta.version is null) return NotFound();

        // The same base URL rule as the admin controller, kept separately. If the two diverge, the
        // codebase served here differs from the update URL shown to administrators.
        var baseUrl = _config[NombresConfig.AppUrl]?.TrimEnd('/') ?? $"{Request.Scheme}://{Request.Host}";
        var codebase = $"{baseUrl}/ext/{secret}/{meta.file}";
        // A missing id yields an empty appid attribute instead of an error.
        var appId = ExtensionDist.IdExtension(_config, meta) ?? "";

        // The $$ raw literal makes only double-brace holes interpolate, and its common indentation
        // is stripped, so the XML declaration starts the response.
        var xml = $$"""
            <?xml version="1.0" encoding="UTF-8"?>
            <gupdate xmlns="http://www.google.com/update2/response" protocol="2.0">
              <app appid="{{appId}}">
                <updatecheck codebase="{{codebase}}" version="{{meta.version}}" />
                <event eventtype="update" eventresult="1" />
                <actcheck launchdelta="false" />
              </app>
            </gupdate>
            """;
        return Content(xml, "application/xml");
    }

    [HttpGet("{secret}/{file}.crx")]
    [AllowAnonymous]
    public IActionResult Crx(string secret, string file)
    {
        if (!SecretOk(secret)) return NotFound();
        var meta = ExtensionDist.Cargar(_config);
        if (meta?.file is null) return NotFound();
        // Revocar = cambiar el secreto: cualquier URL cacheada de la CRX vieja devuelve 404.
        if (!string.Equals(file + ".crx", meta.file, StringComparison.Ordinal)) return NotFound();

        var rutaCrx = Path.Combine(ExtensionDist.Dir(_config), meta.file);
        // Metadata can name a file that is no longer on disk, so existence is checked before
        // serving it.
        if (!System.IO.File.Exists(rutaCrx)) return NotFound();

        // PhysicalFile a secas: no activa range-processing (EnableRangeProcessing = false; default),
        // así que la request de update sirve el CRX completo con 200.
        return PhysicalFile(rutaCrx, "application/x-chrome-extension", meta.file);
    }
}
