/*
 * Exposes HTTP endpoints to capture, delete and list employee face records, using the controller's
 * shared connection, scope and table helpers. A capture first checks the consent date, then that
 * the face table exists, that the employee is in the user's scope and that the employee file
 * exists. It then reads the photo bytes from one of three sources, in priority order: a clock-in
 * record, the file photo, or an uploaded data URL. The bytes are analysed for a face and upserted
 * only if analysis reports no error. Deletion checks scope only; the yearly listing filters the
 * service's results by the user's scope.
 */
using System.Data;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{

    /// <summary>Captura o actualiza la foto y el rostro de un empleado. Exige el
    /// consentimiento biométrico (RRHH) y usa la foto operativa: una checada
    /// concreta, la del expediente o una nueva.</summary>
    [HttpPost("{expedienteId:int}/rostro")]
    public async Task<IActionResult> PutRostro(int expedienteId, [FromBody] RostroDto? d,
        [FromServices] RostroServicio rostro)
    {
        if (d == null) return BadRequest(new { mensaje = "Solicitud inválida." });

        // The consent date must be set, not after today, and in 2020 or later; with today
        // 2025-03-10, a date of 2025-03-11 or 2019-12-31 is rejected.
        if (!d.Consentimiento || d.ConsentimientoFecha == null ||
            d.ConsentimientoFecha.Value.Date > DateTime.Today ||
            d.ConsentimientoFecha.Value.Year < 2020)
            return BadRequest(new { mensaje = "Se requiere la declaración de consentimiento biométrico." });

        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaRostroAsync(db)) return SinTabla();
            // Scope is checked before existence, so an out-of-scope id gets Forbid whether or not
            // its file exists.
            if (await FueraDeAlcanceAsync(db, expedienteId)) return Forbid();
            if (!await Expedientes.ExisteAsync(db, expedienteId))
                return NotFound();

            byte[]? bytes;
            string origen;
            var formato = "jpg";
            var root = RaizAsistencia();
            // A positive ChecadaId wins even when FotoExpediente is also true; zero or null falls
            // through.
            if (d.ChecadaId is > 0)
            {
                // (1) Checada operativa: se valida que pertenezca al empleado.
                var ruta = await Checadas.RutaFotoAsync(
                    db, d.ChecadaId.Value, expedienteId);
                if (string.IsNullOrWhiteSpace(ruta)) return BadRequest(new { mensaje = "Checada no válida." });
                // GetFullPath resolves segments such as "..", so the prefix test runs on the real
                // location; "../x.jpg" resolving outside root is rejected.
                var abs = Path.GetFullPath(Path.Combine(root, ruta));
                if (!abs.StartsWith(root, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(abs))
                    return BadRequest(new { mensaje = "Foto no disponible." });
                bytes = await System.IO.File.ReadAllBytesAsync(abs);
                origen = "Checada #" + d.ChecadaId;
            }
            else if (d.FotoExpediente)
            {
                // (2) Foto del expediente.
                var (fotoRuta, fotoTipo) = await Expedientes.FotoRutaAsync(db, expedienteId);
                // The trailing separator makes the prefix test match only paths inside this
                // company's photo folder, not a sibling folder sharing its name as a prefix.
                var baseDir = Path.GetFullPath(Path.Combine(
                    _config.Direccion(), "wwwroot",
                    "fotos", _personal.Empresa.Trim())) + Path.DirectorySeparatorChar;
                // An empty string marks a missing path and fails the length test below.
                var rutaAbs = string.IsNullOrWhiteSpace(fotoRuta) ? "" : Path.GetFullPath(fotoRuta);
                if (rutaAbs.Length == 0 || !rutaAbs.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
                    || !System.IO.File.Exists(rutaAbs))
                    return BadRequest(new { mensaje = "El expediente no tiene foto registrada." });
                bytes = await System.IO.File.ReadAllBytesAsync(rutaAbs);
                origen = "Expediente";
                // Only an exact, case-sensitive "image/png" switches to png; any other stored type
                // keeps jpg.
                if (string.Equals(fotoTipo, "image/png"))
                    formato = "png";
            }
            else
            {
                // (3) Foto nueva (base64).
                var src = d.Foto ?? "";
                var comma = src.IndexOf(',');
                // A comma at index 0 or no comma is rejected, as is any data URL not declaring
                // jpeg or png.
                if (comma <= 0 || (!src.StartsWith("data:image/jpeg", StringComparison.OrdinalIgnoreCase)
                    && !src.StartsWith("data:image/png", StringComparison.OrdinalIgnoreCase)))
                    return BadRequest(new { mensaje = "Formato de foto inválido." });
                // Invalid base64 after the comma throws, and the throw becomes a 400 rather than
                // reaching the outer 500 handler.
                try { bytes = Convert.FromBase64String(src[(comma + 1)..]); }
                catch { return BadRequest(new { mensaje = "Foto corrupta." }); }

                // The stored format comes from these leading signature bytes, not the declared
                // MIME type, so PNG bytes sent as image/jpeg are saved as png.
                bool esJpg = bytes.Length > 3 && bytes[0] == 0xFF && bytes[1] == 0xD8 && bytes[2] == 0xFF;
                bool esPng = bytes.Length > 8
                    && bytes[0] == 0x89 && bytes[1] == 0x50 && bytes[2] == 0x4E && bytes[3] == 0x47;
                if (!esJpg && !esPng) return BadRequest(new { mensaje = "Formato de foto inválido." });
                // The size limit applies to the decoded bytes and only to uploads, not to checada
                // or file photos.
                if (bytes.Length > 525000) return BadRequest(new { mensaje = "La foto es demasiado grande." });
                origen = "Captura";
                if (esPng) formato = "png";
            }

            var analisis = await rostro.AnalizarAsync(bytes);
            // A non-null message from the analysis is returned as the 400 text and nothing is
            // stored.
            var errorRostro = Rostros.ErrorRostro(analisis);
            if (errorRostro != null) return BadRequest(new { mensaje = errorRostro });

            // The consent date is stored as a date only, with any time part dropped.
            await Rostros.UpsertAsync(db, root, expedienteId, bytes,
                string.Equals(formato, "png"),
                analisis.Rasgos, origen, d.ConsentimientoFecha.Value.Date, Usuario);
            _log.LogInformation("Rostro capturado expediente={E} origen={O} usuario={U}",
                expedienteId, origen, Usuario);
            return Ok(new { ok = true, mensaje = "Rostro capturado." });
        }
        catch (Exception ex)
        {
            // Any unexpected exception is logged with the employee id and reported as a generic
            // 500.
            _log.LogError(ex, "PutRostro falló expediente={E}", expedienteId);
            return StatusCode(500, new { mensaje = "Error interno del servidor." });
        }
    }

    /// <summary>Elimina la captura de rostro de un empleado.</summary>
    [HttpDelete("{expedienteId:int}/rostro")]
    public async Task<IActionResult> DeleteRostro(int expedienteId)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (await FueraDeAlcanceAsync(db, expedienteId)) return Forbid();
            // A zero result means there was no face record, which becomes 404 instead of success.
            var n = await Rostros.EliminarAsync(db, expedienteId, "retiro", Usuario);
            return n != 0 ? Ok(new { ok = true, mensaje = "Rostro eliminado." })
                          : NotFound(new { mensaje = "No hay rostro capturado." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "DeleteRostro falló expediente={E}", expedienteId);
            return StatusCode(500, new { mensaje = "Error interno del servidor." });
        }
    }

    /// <summary>Empleados dentro del alcance del usuario con su estado de rostro.</summary>
    [HttpGet("rostros")]
    public async Task<IActionResult> GetRostros([FromQuery] int? anio = null)
    {
        // A missing or out-of-range year falls back to the current year; anio=1999 lists the
        // current year.
        var anioPeriodo = anio is >= 2020 and <= 2099 ? anio.Value : DateTime.Today.Year;
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablaAsync(db)) return SinTabla();

            // The period covers 1 January to 31 December of the chosen year.
            var desde = new DateTime(anioPeriodo, 1, 1);
            var hasta = new DateTime(anioPeriodo, 12, 31);
            var lista = await Rostros.EstadoRostrosAsync(db, desde, hasta);

            var alcance = await AlcanceAsync(db);
            // A null scope applies no filter; otherwise only employees whose id is in the scope
            // remain.
            if (alcance != null)
                lista = lista.Where(x => alcance.Contains(x.Item1)).ToList();

            // baja is true only when the fifth tuple value is exactly "S".
            return Ok(lista.Select(x => new { id = x.Item1, nombre = x.Item2,
                centro = x.Item3, centroId = x.Item4,
                baja = x.Item5 == "S" }));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "GetRostros falló anio={A}", anioPeriodo);
            return StatusCode(500, new { mensaje = "Error interno del servidor." });
        }
    }
}
