/*
 * Serves the JSON API for the IMSS movement validator: it lists insured workers from the
 * configured SUA data, marks a movement ready by fetching its acuse from SUA and storing it, and
 * sends back a stored acuse file. The mark and download actions check PuedeAdministrar before
 * touching the database. Every action turns exceptions into a logged 500 with a fixed message, so
 * exception detail never reaches the client. Marking keeps one connection from Db() for the lookup
 * and the save, while the SUA calls use the separate connection string from _cs.GetConexionIBC().
 */
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Personal.Controllers
{
    // Validador SUA / movimientos IMSS.
    public partial class MovimientosImssController : ControllerBase
    {
        // Datos del SUA configurado: asegurados de la empresa.
        [HttpGet("datos")]
        public async Task<IActionResult> ObtenerDatos()
        {
            try
            {
                // RequestAborted lets the SUA read stop if the client disconnects.
                var (ok, error, datos) = await SuaServicio.ObtenerAsync(_cs.GetConexionIBC(), _log,
                    ct: HttpContext.RequestAborted);
                // A failed read still answers 200, so callers must check success; trabajadores
                // comes back as an empty array rather than being absent.
                if (!ok || datos == null)
                    return Ok(new { success = false, mensaje = error, trabajadores = Array.Empty<object>() });

                // Active workers come first because true sorts before false under descending; ties
                // are then ordered by paternal and then maternal surname.
                return Ok(new
                {
                    success = true,
                    trabajadores =
                        from a in datos.Asegurados
                        orderby a.Activo descending, a.ApellidoPaterno, a.ApellidoMaterno
                        select new
                        {
                            // Dates go out as yyyy-MM-dd text and stay null when the worker has
                            // none.
                            nss = a.Nss,
                            apellidoPaterno = a.ApellidoPaterno,
                            apellidoMaterno = a.ApellidoMaterno,
                            nombre = a.Nombre,
                            curp = a.Curp,
                            sbc = a.Sbc,
                            activo = a.Activo,
                            fechaAlta = a.FechaAlta?.ToString("yyyy-MM-dd"),
                            fechaBaja = a.FechaBaja?.ToString("yyyy-MM-dd"),
                            tipoTrabajador = a.TipoTrabajador,
                            jornada = a.Jornada,
                            tipoSalario = a.TipoSalario,
                            umf = a.Umf,
                            claveTrabajador = a.ClaveTrabajador
                        }
                });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error al consultar los datos del SUA");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "No se pudieron consultar los datos del SUA" });
            }
        }

        // Marcar un movimiento como listo para presentar: guarda su acuse.
        [HttpPost("{id:int}/mover")]
        public async Task<IActionResult> MarcarMovimiento(int id)
        {
            // The permission check runs first, so an unauthorised call never opens a connection.
            if (!PuedeAdministrar())
                return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "No tiene permisos para gestionar empleados." });

            try
            {
                using var db = Db();
                await db.OpenAsync();

                // The route id is resolved to the id passed to SUA; null means the movement is
                // unknown, which ends in a 400 with nothing stored.
                var idAcuse = await ObtenerOCrearGrupoAsync(db, id);
                if (idAcuse == null)
                    return BadRequest(new { mensaje = "Ese movimiento no existe." });

                var (listo, mensaje, acuse) = await SuaValidadorAltasServicio.ListoParaMoverAsync(
                    _cs.GetConexionIBC(), _log, idAcuse.Value, HttpContext.RequestAborted);
                // An empty acuse counts as a failure just like listo being false, giving a 502
                // with the service message or a default one.
                if (!listo || acuse.Length == 0)
                    return StatusCode(StatusCodes.Status502BadGateway, new { mensaje = mensaje ?? "No se pudo obtener el acuse del SUA." });

                // The save runs only after SUA returns a non-empty acuse, so a failed check leaves
                // nothing stored; it receives both the route id and the resolved id.
                await GuardarAcuseAsync(db, id, idAcuse.Value, acuse);

                // The message quotes the resolved id, not the route id.
                return Ok(new { ok = true, mensaje = "Movimiento " + idAcuse + " queda marcado como listo para presentar." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error al marcar el movimiento IMSS");
                return StatusCode(StatusCodes.Status500InternalServerError, new { mensaje = "No se pudo marcar el movimiento" });
            }
        }


        // Descargar el acuse guardado de un movimiento IMSS.
        [HttpGet("{id:int}/acuse")]
        public async Task<IActionResult> DescargarAcuse(int id)
        {
            // Unlike the JSON actions, a denial here returns plain text.
            if (!PuedeAdministrar())
                return StatusCode(StatusCodes.Status403Forbidden, "No tiene permisos para gestionar empleados.");

            try
            {
                using var db = Db();
                // When ExisteMovimientoHrLegacyAsync is false, the endpoint answers 404 for every
                // id.
                if (!await ExisteMovimientoHrLegacyAsync(db))
                    return NotFound();

                var rutaAcuse = await ObtenerRutaAcuseAsync(db, id);
                if (string.IsNullOrWhiteSpace(rutaAcuse))
                    return NotFound("Este empleado aún no tiene acuses.");

                // El archivo debe quedar dentro de la carpeta raíz y existir.
                var raiz = RaizDispmag();
                // GetFullPath resolves .. segments before the prefix test, so with root C:\raiz a
                // stored path C:\raiz\..\otro\a.pdf becomes C:\otro\a.pdf and is rejected.
                var archivo = Path.GetFullPath(rutaAcuse);
                // Appending the separator stops a sibling such as C:\raizB from passing for
                // C:\raiz, and the root path itself never passes; the comparison ignores case.
                if (!archivo.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) || !System.IO.File.Exists(archivo))
                    return NotFound();

                // no-store keeps the acuse out of caches.
                Response.Headers["X-Contenido-Descargable"] = "1";
                Response.Headers["Cache-Control"] = "no-store";
                // The whole file is read into memory and sent as application/octet-stream without
                // a file name.
                var bytes = await System.IO.File.ReadAllBytesAsync(archivo);
                return File(bytes, "application/octet-stream");
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error al descargar el acuse IMSS");
                return StatusCode(StatusCodes.Status500InternalServerError, "No se pudo descargar el acuse");
            }
        }
    }
}
