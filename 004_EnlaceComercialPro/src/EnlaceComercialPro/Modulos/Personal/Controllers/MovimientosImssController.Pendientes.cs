/*
 * Serves payroll staff the pending IMSS registration changes, one employee's change history, and
 * the export of pending changes to the SUA import folder. Each action opens its own connection
 * through Db and turns any unexpected exception into a logged 500 with a generic message. The
 * listing uses the SUA file only to flag rows, while the export will not go ahead without it.
 * Validation failures in the export return 200 with success false, so callers must check that flag
 * rather than the status code.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController : ControllerBase
{
    [HttpGet("tabla")]
    public async Task<IActionResult> Tabla(string? estatus)
    {
        try
        {
            using var cn = Db();
            // When TablaAsync reports false, the listing answers with an empty array instead of an
            // error.
            if (!await TablaAsync(cn))
                return Ok(Array.Empty<object>());

            // A blank or whitespace estatus becomes "" (every row); otherwise it is trimmed and upper-cased,
            // so " pend " filters as "PEND".
            var lista = (await MovimientosImssDatos.ListaAsync<Item>(
                cn,
                string.IsNullOrWhiteSpace(estatus) ? "" : estatus!.Trim().ToUpperInvariant())).ToList();

            var hoy = DateTime.Today;
            // enSua stays null when no SUA path is configured or the SUA file can't be read.
            // GotoSua is then null for rows that would generate a change, and false for the rest.
            Func<Item, bool>? enSua = null;
            if ((await SuaRutaAsync(cn)).Length > 0)
            {
                var (leido, _, sua) = await _cs.GetConexionIBC().LeerSuaAsync(_log, false, HttpContext.RequestAborted);
                if (leido && sua != null)
                    enSua = x => EmpleadosPro.DiagnosticoIncluidoEnArchivo(sua, x.NSS);
            }

            return Ok(lista.Select(x => new
            {
                x.Id,
                x.Nombre,
                x.ApPaterno,
                x.ApMaterno,
                x.NSS,
                x.SAR,
                x.CURP,
                x.RFC,
                x.NumEmpleado,
                x.Sueldo,
                x.Modalidad,
                x.Cliente,
                x.Estatus,
                x.FInicioRelLab,
                GotoSua = x.GenerarMovimiento(hoy) ? enSua?.Invoke(x) : false,
                x.Timestamp
            }));
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al leer `Movimientos IMSS`");
            return StatusCode(500, new { mensaje = "Error interno del servidor." });
        }
    }

    [HttpPost("{id:int}/accion")]
    public async Task<IActionResult> Accion(int id)
    {
        // Checked before any database work; the action then returns the history from
        // PerfilHistorialAsync for the given id.
        if (!PuedeAdministrar())
            return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "Solo Administradores o Supervisores pueden realizar movimientos fuera de la captura de LoginPro." });

        try
        {
            using var cn = Db();
            var hist = await PerfilHistorialAsync(cn, id);
            return Ok(hist);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al acceder a un movimiento IMSS");
            return StatusCode(500, new { mensaje = "Error interno del servidor." });
        }
    }

    /// <summary>Escribe los archivos de movimientos pendientes en la carpeta de envío dentro de la
    /// ruta SUA, tras borrar los archivos fijos de un envío anterior, con la codificación de SUA.</summary>
    [HttpPost("sua/enviar")]
    public async Task<IActionResult> EnviarSua()
    {
        if (!PuedeAdministrar())
            return StatusCode(StatusCodes.Status403Forbidden, new { mensaje = "Solo Administradores o Supervisores pueden realizar movimientos fuera de la captura de LoginPro." });

        try
        {
            // Unlike the listing, a failed SUA read stops the export, and its error message is
            // returned with success false.
            var (okSua, errSua, sua) = await _cs.GetConexionIBC().LeerSuaAsync(_log, true, HttpContext.RequestAborted);
            if (!okSua || sua == null)
                return Ok(new { success = false, mensaje = errSua });

            using var cn = Db();
            var ruta = await SuaRutaAsync(cn);
            // ErrorFmt yields a message when the configured path is unusable and null otherwise.
            if (ErrorFmt(ruta) is { } eRuta)
                return Ok(new { success = false, mensaje = eRuta });

            var arma = await ArmarPaqueteSuaAsync(cn, sua, true);
            // With nothing to write, the message separates a package left empty by omitted items
            // from one with no pending changes.
            if (arma.Vacio)
                return Ok(new { success = false, mensaje = arma.Omitidos.Count > 0 ? "Hay movimientos IMSS pendientes que aún no se pueden enviar por información faltante o inválida (ver OMITIDOS)." : "No hay movimientos IMSS pendientes de envío en este momento.", errores = arma.Omitidos });

            // Trailing separators are stripped before combining, so C:\SUA\ gives
            // C:\SUA\Movimientos.
            var dirEnvio = Path.Combine(ruta.Trim().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), "Movimientos");
            Directory.CreateDirectory(dirEnvio);
            // Deleting every fixed name first keeps a file from a previous send from being
            // imported again when this package doesn't rewrite it.
            foreach (var nombreFijo in ArchivosSuaFijos)
            {
                var pathFijo = Path.Combine(dirEnvio, nombreFijo);
                if (System.IO.File.Exists(pathFijo))
                    System.IO.File.Delete(pathFijo);
            }

            // CodificacionSua picks each file's encoding from its activo flag. A cancelled request
            // can stop the loop midway and leave only some files written.
            foreach (var (archivo, linea, activo) in arma.Archivos)
                await System.IO.File.WriteAllTextAsync(
                    Path.Combine(dirEnvio, archivo),
                    linea, CodificacionSua(activo), HttpContext.RequestAborted);

            // An audit failure is swallowed, so files already written are still reported as a
            // success.
            try
            {
                await AuditoriaAdmin.RegistrarAsync(cn, Usuario, "Movimientos IMSS enviados a SUA", $"Altas: {arma.Altas}; movimientos: {arma.Movimientos}; omitidos: {arma.Omitidos.Count}; carpeta: {dirEnvio}", Ip, null);
            }
            catch { }

            return Ok(new { success = true, carpeta = dirEnvio, pasos = arma.Pasos, incluidos = arma.Incluidos, omitidos = arma.Omitidos, altas = arma.Altas, movimientos = arma.Movimientos });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error al enviar movimientos pendientes a SUA");
            return StatusCode(500, new { mensaje = "Error interno del servidor." });
        }
    }
}
