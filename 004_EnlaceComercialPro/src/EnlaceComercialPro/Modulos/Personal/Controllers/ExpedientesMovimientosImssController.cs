/*
 * Serves two read-only endpoints for one employee's IMSS movements, both keyed by the employee id
 * in the route. Each request opens its own SQL connection, looks up the employee's NSS and goes on
 * only with an 11-digit value. The list endpoint returns the movements, the captured receipts and
 * the last-download date as one JSON object. The receipt endpoint finds the stored receipt and
 * batch files for a batch id, keeps them inside the company's folder, checks that the batch holds
 * the employee's NSS and returns the receipt only if its bytes start as a PDF.
 */
using System.Data;
using System.Text;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

// Movimientos IMSS: altas/bajas/modificaciones por empleado + la constancia original (SUA).
[Route("api/rrhh/expedientes")]
[ApiController]
[Authorize(Policy = "Interno")]
[RequiresPermission("Nomina", "Empleados.Expedientes")]
[RequierePersonal]
public class ExpedientesMovimientosImssController : ControllerBase
{
    private readonly IPersonalConnectionAccessor _cs;
    private readonly IConfiguration _config;
    private readonly ILogger<ExpedientesMovimientosImssController> _log;
    /// <summary>
    /// The same generic text is logged and sent to the client, so exception details never reach the
    /// response body.
    /// </summary>
    private const string MsgError = "Ocurrió un error al procesar la solicitud.";

    public ExpedientesMovimientosImssController(IPersonalConnectionAccessor cs, IConfiguration config, ILogger<ExpedientesMovimientosImssController> log)
    { _cs = cs; _config = config; _log = log; }

    /// <summary>
    /// Every call builds a new connection; callers own it and dispose it through their using
    /// declaration.
    /// </summary>
    private SqlConnection Db() => new SqlConnection(_cs.GetConexionIBC());

    private string SlugEmpresa()
    {
        HttpContext?.RequestServices?.GetService(typeof(ICompanyContext));
        return _cs.Slug;
    }

    /// <summary>
    /// Yields null when no employee row matches, which both endpoints treat as not found.
    /// </summary>
    private static Task<string?> NssDeAsync(SqlConnection db, int id)
        => db.ExecuteScalarAsync<string>("SELECT Nss FROM dbo.IbcEmpleados WHERE IdEmpleado=@i", new { i = id });

    /// <summary>Movimientos del empleado (SUA) + sus constancias capturadas.</summary>
    [HttpGet("{id:int}/movimientos-imss")]
    public async Task<IActionResult> Movimientos(int id)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            var nss = await NssDeAsync(db, id);
            if (nss is null) return NotFound(new { mensaje = "Empleado no encontrado." });
            nss = nss.Trim();
            // After trimming, the NSS must be exactly 11 digits. For example, " 1234567890 " trims
            // to 10 digits and gets a 200 with sinNss set and empty arrays, not an error.
            if (nss.Length != 11 || !nss.All(char.IsDigit))
                return Ok(new { sinNss = true, constancias = Array.Empty<object>(), capturados = Array.Empty<object>() });

            var movs = await db.MovimientosConstanciasPorEmpleadoAsync(nss);
            // Keeps only exact NSS matches and sorts newest first. Fecha is used when present and
            // Recepcion when it is null, and equal dates are ordered by Lote descending.
            var lista = movs.Where(m => m.Nss == nss)
                .OrderByDescending(m => m.Fecha ?? m.Recepcion).ThenByDescending(m => m.Lote)
                .Select(m => new { tipo = m.Tipo, fecha = m.Fecha, rechazado = m.Rechazado, salario = m.Salario, umf = m.Umf, tipoSalario = m.TipoSalario,
                    tipoTrabajador = m.TipoTrabajador, causaBaja = m.CausaBaja, error = m.ErrorImss, datoImss = m.DatoImss, nombre = m.Nombre, lote = m.Lote.ToString(), loteId = m.LoteId, folio = m.Folio, recepcion = m.Recepcion })
                .ToList();
            // Captured receipts are queried only when TieneConstanciasImssAsync reports they
            // exist; otherwise capturados stays an empty array.
            object constancia = Array.Empty<object>();
            if (await db.TieneConstanciasImssAsync())
                constancia = await db.ConstanciasImssPorEmpleadoAsync(nss);
            var upd = await db.FechaUltimaActualizacionMovimientosImssAsync();
            return Ok(new { nss, constancias = lista, capturados = constancia, ultimaDescarga = upd });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, MsgError);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }

    /// <summary>La constancia original de un movimiento (PDF), si fue capturado en el IMSS oficial.</summary>
    [HttpGet("{id:int}/movimientos-imss/constancia/{loteId:int}")]
    public async Task<IActionResult> Constancia(int id, int loteId)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            var nss = (await NssDeAsync(db, id))?.Trim();
            // Every rejection in this endpoint is a bare 404, so the caller cannot tell which
            // check failed.
            if (string.IsNullOrWhiteSpace(nss) || nss.Length != 11 || !nss.All(char.IsDigit)) return NotFound();

            var (rutaConstancia, rutaLote, lote) = await db.MovimientoConstanciaAsync(loteId);
            if (string.IsNullOrWhiteSpace(rutaConstancia) || string.IsNullOrWhiteSpace(rutaLote)) return NotFound();

            // Falls back to the built-in folder when the setting is missing or null.
            var appData = _config.GetValue("SyncRrhh:AppData", @"C:\inetpub\wwwroot\app_data") ?? @"C:\inetpub\wwwroot\app_data";
            // The company slug is the last path segment, so each company's files sit under their
            // own root.
            var raiz = Path.GetFullPath(Path.Combine(appData, "empresas", "movimientos-imss", SlugEmpresa()));
            var archivo = Path.GetFullPath(rutaConstancia);
            var archivoLote = Path.GetFullPath(rutaLote);

            // Evita lectura arbitraria de archivos (path traversal): solo se aceptan archivos
            // existentes dentro de la raíz de esta empresa (comparación de ruta canónica).
            bool EnRaiz(string f) => f.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) && System.IO.File.Exists(f);
            // Appending the separator stops a sibling folder such as "...\empresa2" from passing
            // as inside "...\empresa". Both the receipt and the batch file must pass this check.
            if (!EnRaiz(archivo) || !EnRaiz(archivoLote)) return NotFound();

            // El lote debe contener un movimiento de este empleado (por NSS).
            var contenido = await System.IO.File.ReadAllTextAsync(archivoLote, Encoding.Latin1);
            // A batch id that belongs to another employee fails here, because none of its parsed
            // movements carry this NSS.
            var movs = LoteMovimientosImss.Parsear(contenido, loteId, lote, null, null);
            if (!movs.Any(m => m.Nss == nss)) return NotFound();

            // Nunca se devuelve un archivo cuyo encabezado no corresponda a un PDF.
            var cabecera = await System.IO.File.ReadAllBytesAsync(archivo);
            // The whole file is read once; the first four bytes are checked against the "%PDF"
            // signature and the same array becomes the response body.
            if (cabecera.Length < 5 ||
                cabecera[0] != 0x25 || cabecera[1] != 0x50 || cabecera[2] != 0x44 || cabecera[3] != 0x46) // %PDF
                return NotFound();

            // Setting the header to inline lets the browser show the PDF rather than download it.
            Response.Headers["Content-Disposition"] = "inline";
            return File(cabecera, "application/pdf");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, MsgError);
            return StatusCode(500, new { mensaje = MsgError });
        }
    }
}
