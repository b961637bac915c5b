/*
 * Serves three admin-only endpoints over a tray of social-security movements: one builds a zip of
 * batch files, one unlinks a movement, and one previews a movement's stored batch line. Each
 * endpoint checks PuedeAdministrar first and returns 403 before any database work. Each then gets
 * its own connection from Db(). Logging through BitacoraAvanzadaService is wrapped in an empty
 * catch, so a failed log entry never blocks the response. Unexpected exceptions are logged and
 * answered with a generic 500.
 */
using System.IO.Compression;
using System.Text;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController : ControllerBase
{
    [HttpPost("generar2")]
    public async Task<IActionResult> Generar2()
    {
        if (!PuedeAdministrar()) return StatusCode(403, new { mensaje = "No tiene permisos para realizar esta acción." });
        try
        {
            var (ok, error, configuracion) = await EmisoraSuaValidator.ObtenerExactamenteUnoAsync(_cs.GetConexionZALSAZO(), _log, true, HttpContext.RequestAborted);
            // A failed validation or a null configuration stops here with 400 and the validator's
            // own message.
            if (!ok || configuracion == null) return BadRequest(new { mensaje = error });

            using var db = Db();
            var resultado = await ArmarPaqueteSuaAsync(db, configuracion, false);
            // The Omitidos count tells two cases apart: if it is above zero, pending movements
            // existed but none could be generated; if it is zero, nothing was pending. The skipped
            // items are returned as errores.
            if (resultado.Vacio)
                return BadRequest(new { mensaje = resultado.Omitidos.Count > 0 ? "No hay archivos SUA generables." : "No hay movimientos pendientes para generar." , errores = resultado.Omitidos });

            using var mem = new MemoryStream();
            // The archive must be disposed before mem.ToArray() runs, because disposal writes the
            // zip's central directory. leaveOpen true keeps mem readable after that.
            using (var archive = new ZipArchive(mem, ZipArchiveMode.Create, true))
            {
                foreach (var (nombre, contenido, esAnsi) in resultado.Archivos)
                {
                    // Each entry takes its encoding from its own esAnsi flag. Disposing the writer
                    // flushes and closes the entry.
                    using var writer = new StreamWriter(archive.CreateEntry(nombre).Open(), CodificacionSua(esAnsi));
                    writer.Write(contenido);
                }
            }
            try
            {
                await BitacoraAvanzadaService.RegistrarAsync(db, Usuario, "Movimientos.Generar4SUA",
                    $"2=>{resultado.TotalSpu};3=>{resultado.TotalSpa};por_generar=>{resultado.Omitidos.Count}", ip: Ip);
            }
            catch { }

            // Sends the same three counts as the log entry, escaped because ';' is not kept
            // literal, so 5, 2 and 1 become "5%3B2%3B1".
            Response.Headers["X-SUA"] = Uri.EscapeDataString($"{resultado.TotalSpu};{resultado.TotalSpa};{resultado.Omitidos.Count}");
            return File(mem.ToArray(), "application/zip",
                $"SUA_{configuracion.RegistroPatronal}_{DateTime.Now:yyyyMMdd_HHmm}.zip");
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al generar los archivos SUA.");
            return StatusCode(500, new { mensaje = "No se pudo completar la operación." });
        }
    }

    [HttpPost("{id:int}/desvincular")]
    public async Task<IActionResult> Desvincular(int id)
    { if (!PuedeAdministrar()) return StatusCode(403, new { mensaje = "No tiene permisos para realizar esta acción." }); try { using var db = Db();
      // If zero rows are affected, the request gets a 409, which covers both an already unlinked
      // and an already processed movement.
      if (await MovimientosImssService.DesvincularAsync(db, id) == 0) return Conflict(new { mensaje = "El movimiento se desvinculó o ya fue procesado." });
        try { await BitacoraAvanzadaService.RegistrarAsync(db, Usuario, "Desvinculo", $"id => {id}", ip: Ip); } catch { }
        return Ok(new { success = true }); }
      catch (Exception ex) { _log.LogError(ex, "Error al desvincular movimiento IMSS."); return StatusCode(500, new { mensaje = "No se pudo completar la operación." }); } }

    [HttpGet("{id:int}/sua")]
    public async Task<IActionResult> VistaPreviaSua(int id)
    { if (!PuedeAdministrar()) return StatusCode(403, new { mensaje = "No tiene permisos para realizar esta acción." });
      try {
      using var db = Db(); await db.OpenAsync();
      var r = await MovimientosImssService.ObtenerPaqueteSuaAsync(db, id);
      if (r.LineaModal == null) return NotFound(new { mensaje = "No hay un paquete SUA vigente para este movimiento." });
      // GetFullPath resolves any ".." segments before the prefix check. Adding the separator means
      // a sibling folder such as the root name plus "x" is rejected.
      var raiz = RaizDispmag(); var rutaCompleta = Path.GetFullPath(r.RutaGuardada ?? "");
      if (!rutaCompleta.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(rutaCompleta))
          return NotFound(new { mensaje = "La referencia del archivo ya no está disponible." });
      // The stored file's bytes are decoded as UTF-8, and that text goes to the generator together
      // with the movement's line.
      var esAnsi = Encoding.UTF8.GetString(await System.IO.File.ReadAllBytesAsync(rutaCompleta));
      var (ok, _, msg, _, detMensaje, _) = await GeneraSuaDeBajas2025.GenerarPorLineaModalAsync(
          _cs.GetConexionZALSAZO(), _log, r.LineaModal, esAnsi, HttpContext.RequestAborted, true);
      // A generator failure is reported as 502 with its message, while success returns the detail
      // message.
      return ok ? Ok(new { ok = true, mensaje = detMensaje }) : StatusCode(502, new { ok = false, mensaje = msg });
      }
      catch (Exception ex) { _log.LogError(ex, "Error al obtener la vista previa SUA del movimiento {Id}", id); return StatusCode(500, new { mensaje = "No se pudo completar la operación." }); }
    }
}
