/*
 * Runs a screen for payroll sends. Index refreshes the pending sends through CpqRegistroDatos and
 * passes the history and FIT tables to the view through ViewBag. CpqListar repeats that refresh,
 * then sends the browser back to Index with an HX-Redirect header. CpqSubir saves a hand-uploaded
 * export under a timestamped name in the internal sends folder and registers it. CpqDescargar
 * returns a kept original file. Every action catches its exceptions and returns a readable message
 * instead of an error status.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    /// <summary>La columna CPQ lleva "5 " (con blanco final): se compara siempre normalizado.</summary>
    private static string Norm(string? codigo) => (codigo ?? "").Trim();

    private readonly ILogger<ImportFitController> _logger;
    private readonly IWebHostEnvironment _env;
    private readonly IConnectionStringAccessor _connectionProvider;
    private readonly EnlaceSuite.Shared.Integraciones.Sql.ISqlDialectProvider? _dialect;

    public ImportFitController(ILogger<ImportFitController> logger, IWebHostEnvironment env,
        IConnectionStringAccessor connectionProvider, INominaCompanyContext tenant, EnlaceSuite.Shared.Integraciones.Sql.ISqlDialectProvider? dialect = null)
    {
        _tenant = tenant;
        _logger = logger;
        _env = env;
        _connectionProvider = connectionProvider;
        _dialect = dialect;
    }

    [HttpGet("")]
    public IActionResult Index()
    {
        // If preparing pending sends throws, its message is kept for the view and the page still
        // renders with whatever history and tables can be read.
        string? erCpq = null;
        try { CpqRegistroDatos.PrepararPendientes(); }
        catch (Exception ex) { erCpq = ex.Message; _logger.LogError(ex, "ImportFit CPQ: preparar registro"); }
        ViewBag.EnviosCpqPendientes = CpqRegistroDatos.LeerHistorial(12);
        ViewBag.ErCpq = erCpq;
        ViewBag.CpqFit = CpqRegistroDatos.LeerTablasFit();
        return View("~/Modulos/Nomina/Views/ImportarFit/Index.cshtml");
    }

    /// <summary>Trae la lista de envios y descarga los pendientes.</summary>
    [HttpPost("cpq/listar")]
    public IActionResult CpqListar()
    {
        // The body is empty, and the HX-Redirect header makes the client load Index, which shows
        // the refreshed list. On failure an error fragment from ErrorHtml is returned instead.
        try { CpqRegistroDatos.PrepararPendientes(); Response.Headers.Append("HX-Redirect", Url.Action(nameof(Index))!); return Content(""); }
        catch (Exception ex) { _logger.LogError(ex, "CPQ: listar/descargar"); return ErrorHtml("No he podido leer la carpeta de envios.", ex.Message); }
    }

    /// <summary>
    /// Recibe el XML del envio CPQ (export.dat) subido a mano (plan B cuando el robot de la red no conecta)
    /// y lo registra como pendiente.
    /// </summary>
    [HttpPost("cpq/subir")]
    [DisableRequestSizeLimit]
    public IActionResult CpqSubir(IFormFile? file)
    {
        try
        {
            // A missing or empty upload is rejected before anything touches the disk.
            if (file == null || file.Length == 0)
                return ErrorHtml("No he recibido ningun fichero.", "Elige el export.xml que CPQ te ha enviado por correo (carpeta www del envio).");
            // ToLowerInvariant makes the check case-insensitive, so "EXPORT.XML" passes. Only the
            // file name is checked, not the content.
            var ext = Path.GetExtension(file.FileName).ToLowerInvariant();
            if (ext != ".xml" && ext != ".dat")
                return ErrorHtml("Ese fichero no es un envio CPQ.", $"Se admiten export.xml / export.dat. Me has dado '{file.FileName}'.");

            var dir = CpqRegistroDatos.DirEnviosInternos();
            // Spaces become underscores, so "export final.XML" is stored as "<UTC
            // yyyyMMddHHmmss>_export_final.xml".
            var limpio = Path.GetFileNameWithoutExtension(file.FileName).Replace(' ', '_');
            var dest = Path.Combine(dir, $"{DateTime.UtcNow:yyyyMMddHHmmss}_{limpio}{ext}");
            // FileMode.CreateNew throws if the name already exists, for example two uploads with
            // the same name in the same second. The catch then reports that the file could not be
            // saved. The using block closes the stream before registration, so RegistrarDeFichero
            // reads a complete file.
            using (var fs = new FileStream(dest, FileMode.CreateNew, FileAccess.Write, FileShare.None))
                file.CopyTo(fs);

            // A non-null result is the rejection message, and detalle carries the extra text. The
            // copied file stays in the folder in that case.
            var er = CpqRegistroDatos.RegistrarDeFichero(dest, out var detalle);
            if (er != null) { _logger.LogWarning("CPQ subir: registro rechazado: {Er}", er); return ErrorHtml(er, detalle); }
            Response.Headers.Append("HX-Redirect", Url.Action(nameof(Index))!);
            return Content("");
        }
        catch (Exception ex) { _logger.LogError(ex, "CPQ: subir manual"); return ErrorHtml("No he podido guardar el fichero.", ex.Message); }
    }

    /// <summary>Descarga el fichero original del envio (export.xml) para subirlo a mano si el robot no funciona.</summary>
    [HttpGet("cpq/descargar")]
    public IActionResult CpqDescargar(string? id, string? tipo)
    {
        try
        {
            // When no kept file matches id and tipo, the answer is plain text with a normal
            // success status, not a 404.
            if (!CpqRegistroDatos.AbrirFicheroEnvio(id, tipo, out var ruta, out var nombre))
                return Content("No tengo el fichero de ese envio conservado (se guarda a partir de ahora).", "text/plain");
            // ruta is set whenever AbrirFicheroEnvio returns true. The content type is always
            // application/xml, and nombre becomes the download file name.
            return PhysicalFile(ruta!, "application/xml", nombre);
        }
        catch (Exception ex) { _logger.LogError(ex, "CPQ: descargar fichero"); return Content("No he podido abrir el fichero de ese envio: " + ex.Message, "text/plain"); }
    }
}
