/*
 * Serves the attendance list, downloads a stored justification file, and justifies or unjustifies
 * an absence. Each action opens its own connection from Db, and data access goes through
 * AsistenciaHelper. The download, justify and unjustify actions check company scope with
 * FueraDeAlcanceAsync before reading a file or changing a record, and answer Forbid when it fails.
 * Files are resolved against a root folder and are served or deleted only when the full path stays
 * under that root and exists. Unexpected exceptions are logged with the route id and answered with
 * a 500.
 */
using System.Data.Common;
using System.IO;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Antiforgery;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using static Dapper.SqlMapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // GET api/rrhh/asistencia
        [HttpGet]
        public async Task<IActionResult> Get()
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await TablaAsync(cn))
                    return SinTabla();

                var rows = await AsistenciaHelper.ListarAsync(cn);
                return Ok(rows);
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error asistencia/List");
                return StatusCode(500, new { mensaje = "Error interno del servidor" });
            }
        }

        // GET api/rrhh/asistencia/5/justificante
        [HttpGet("{id:int}/justificante")]
        public async Task<IActionResult> Justificante(int id)
        {
            try
            {
                using var cn = Db();
                var (ruta, tipo, personalId) = await AsistenciaHelper.ObtenerJustificanteAsync(cn, id);
                // A null or empty stored path means no file is recorded, so the request ends as
                // not found before the scope check.
                if (string.IsNullOrEmpty(ruta)) return NotFound();

                // Validación de pertenencia a la empresa.
                if (await FueraDeAlcanceAsync(cn, personalId)) return Forbid();

                // The separator is appended so the prefix test below accepts only paths inside the
                // root folder, not a sibling folder whose name starts with the same text.
                string raiz = AsistenciaHelper.RaizJustificantes(_config, _personal.Empresa) + Path.DirectorySeparatorChar;
                // GetFullPath resolves any ".." segments in the stored path, so the prefix check
                // compares the real location.
                string completa = Path.GetFullPath(Path.Combine(raiz, ruta));
                if (!completa.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(completa))
                    return NotFound();

                // Only these three stored types are served as they are; any other type is sent as
                // a generic binary stream.
                bool permitido = tipo == "application/pdf" || tipo == "image/jpeg" || tipo == "image/png";
                string contentType = permitido ? tipo : "application/octet-stream";
                return PhysicalFile(completa, contentType);
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error asistencia/Justificante {Id}", id);
                return StatusCode(500);
            }
        }

        // POST api/rrhh/asistencia/5/justificar
        [HttpPost("{expedienteId:int}/justificar")]
        public async Task<IActionResult> Justificar(int expedienteId)
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await TablaRostroAsync(cn)) return SinTabla();

                // Validación de pertenencia a la empresa.
                if (await FueraDeAlcanceAsync(cn, expedienteId)) return Forbid();

                // The path is read before the justification row is deleted, so the file can still
                // be located afterwards.
                string ruta = await AsistenciaHelper.RutaEpAsync(cn, expedienteId);
                int borradas = await AsistenciaHelper.BorrarJustificanteAsync(cn, expedienteId);

                if (!string.IsNullOrEmpty(ruta))
                {
                    string raiz = RaizAsistencia();
                    string completa = Path.GetFullPath(Path.Combine(raiz, ruta));
                    // A path outside the root or a missing file leaves the disk untouched, and the
                    // database change still goes ahead.
                    if (completa.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) && System.IO.File.Exists(completa))
                        System.IO.File.Delete(completa);
                }

                bool ok = await AsistenciaHelper.MarcarJustificadaAsync(cn, expedienteId, "Justificada por " + Usuario + " (justif.)");
                _log.LogInformation("Falta justificada expediente={Expediente} usuario={Usuario}",
                    expedienteId, Usuario);
                // borradas is the helper's deletion count; above zero, the message also reports
                // the removed justification.
                string mensaje = borradas > 0 ? "Falta justificada y justificante borrado" : "Falta justificada";
                // The information log above is written whether or not marking succeeded; a false
                // result becomes a 500 with ok set to false.
                if (ok)
                    return Ok(new { ok = true, mensaje = mensaje + "(closed loop)" });
                return StatusCode(500, new { ok = false, mensaje = "No se pudo justificar la falta" });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error asistencia/Justificar {Id}", expedienteId);
                return StatusCode(500, new { mensaje = "Error interno del servidor" });
            }
        }

        // POST api/rrhh/asistencia/5/desjustificar
        [HttpPost("{id:int}/desjustificar")]
        public async Task<IActionResult> Desjustificar(int id)
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await AsistenciaHelper.TablaExpedienteAsync(cn)) return SinTabla();

                var (registroId, personalId, fecha, centroId) = await AsistenciaHelper.ObtenerAsync(cn, id);
                // A zero id from the helper stands for a missing record and is answered with not
                // found.
                if (registroId == 0) return NotFound(new { mensaje = "Registro no encontrado" });

                // Validación de pertenencia a la empresa.
                if (await FueraDeAlcanceAsync(cn, personalId)) return Forbid();

                // Bloqueo por nómina cerrada: la semana debe estar
                // abierta para poder desjustificar.
                if (await CerradoEnRangoAsync(cn, fecha, fecha, centroId)) return SemanaCerrada();

                // Reached only after the existence, scope and open-week checks pass, in that
                // order.
                await AsistenciaHelper.DesjustificarAsync(cn, id);
                return Ok(new { ok = true, mensaje = "Falta desjustificada" });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error asistencia/Desjustificar {Id}", id);
                return StatusCode(500, new { mensaje = "Error interno del servidor" });
            }
        }
    }
}
