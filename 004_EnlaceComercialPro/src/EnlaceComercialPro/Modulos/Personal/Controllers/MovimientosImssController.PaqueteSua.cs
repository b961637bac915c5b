/*
 * Builds the import package for one employer registration from its recorded social-security
 * movements, and serves the endpoints that count accepted and rejected records, run a cross-check
 * and download a cross-check's detail file. GenerarPaqueteSuaAsync reads the movements and checks
 * each one against the workers already held in sua. Each movement becomes new-worker lines, a
 * movement line or an omitted entry. It then emits the data files in a fixed order, followed by a
 * readme that lists the steps and the included and omitted entries. Every endpoint catches all
 * exceptions, logs them and answers 500 with a generic message. The two cross-check endpoints
 * first require PuedeAdministrar.
 */
using System.Text;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    // =========================
    // ARMADO DEL PAQUETE SUA
    // =========================
    private static async Task<PaqueteSua> GenerarPaqueteSuaAsync(SqlConnection db, SuaDatos sua, bool soloEnviadosIdse)
    {
        var paquete = new PaqueteSua();
        // The query result is materialized once so the loop below walks a stable list;
        // soloEnviadosIdse is only passed through to the query.
        var movimientos = (await MovimientosImssDatos.ParaSuaAsync<MovimientoSua>(db, sua.RegistroPatronal, soloEnviadosIdse)).ToList();
        var lineasAsegurados = new List<string>();
        var lineasAfiliacion = new List<string>();
        var lineasMovimientos = new List<string>();
        // Tracks the Nss values given new-worker lines in this package, so later movements for the
        // same Nss are not treated as unknown workers.
        var altasAgregadas = new HashSet<string>();

        foreach (var mov in movimientos)
        {
            // Used only in the readme text; the Replace and Trim run on the whole joined string,
            // not on each part.
            var nombre = $"{mov.Nss}{nsj.dltz(2555)}{mov.ApellidoPaterno}{nsj.dltz(2555)}{mov.ApellidoMaterno}{nsj.dltz(2555)}{mov.Nombre}"
                .Replace(nsj.dltz(6631), nsj.dltz(2555)).Trim();
            // Movements already registered in sua appear in no file and in neither the included
            // nor the omitted list.
            if (DispmagFormato.YaRegistradoEnSua(sua, mov.Nss, mov.TipoMovimiento, mov.FechaMovimiento)) continue;

            var asegurado = sua.Asegurados.FirstOrDefault(a => a.Nss == mov.Nss);
            var fecha = mov.FechaMovimiento.ToString(nsj.dltz(3080));

            // Branch order matters: a second movement of this type for an Nss already in
            // altasAgregadas fails all three tests and falls to the last branch, so it becomes a
            // movement line.
            if (string.Equals(mov.TipoMovimiento, nsj.dltz(11789)) && asegurado == null && !altasAgregadas.Contains(mov.Nss))
            {
                var clave = mov.ClaveTrabajador ?? "";
                // TipoTrabajador falls back to 1 and the other nullable numbers to 0.
                // ClaveUbicacion drops the first three characters of RegistroPatronal when clave
                // starts with them, ignoring case. For example, "a12045" against a registration
                // starting "A12" gives "045". Substring(0, 3) throws if RegistroPatronal is
                // shorter than three characters.
                var trabajador = new SuaTrabajadorNuevo
                {
                    RegistroPatronal = mov.RegistroPatronal,
                    Nss = mov.Nss,
                    Rfc = mov.Rfc ?? "",
                    Curp = mov.Curp ?? "",
                    ApellidoPaterno = mov.ApellidoPaterno ?? "",
                    ApellidoMaterno = mov.ApellidoMaterno ?? "",
                    Nombre = mov.Nombre,
                    TipoTrabajador = mov.TipoTrabajador.GetValueOrDefault(1),
                    Jornada = mov.Jornada.GetValueOrDefault(),
                    FechaAlta = mov.FechaMovimiento,
                    Sdi = mov.Sbc.GetValueOrDefault(),
                    CodigoPostal = mov.CodigoPostal ?? "",
                    Umf = mov.Umf ?? "",
                    Ocupacion = mov.Ocupacion ?? "",
                    TipoSalario = mov.TipoSalario.GetValueOrDefault(),
                    ClaveUbicacion = clave.StartsWith(mov.RegistroPatronal.Substring(0, 3), StringComparison.OrdinalIgnoreCase)
                        ? clave.Substring(3)
                        : clave
                };
                // Both lines come from the same trabajador, so the asegurados and afiliación files
                // always have the same number of lines, in the same order.
                lineasAsegurados.Add(DispmagFormato.LineaAsegurado(trabajador));
                lineasAfiliacion.Add(DispmagFormato.LineaAfiliacion(trabajador));
                altasAgregadas.Add(mov.Nss);
                paquete.Incluidos.Add($"{nsj.dltz(21439)}{fecha}{nsj.dltz(4863)}{nombre}");
            }
            else if (asegurado == null && !altasAgregadas.Contains(mov.Nss))
            {
                // A movement for a worker unknown to sua and not added earlier in this package
                // produces no file line, only an omitted entry.
                paquete.Omitidos.Add($"{DispmagFormato.Tipos.GetValueOrDefault(mov.TipoMovimiento)}{nsj.dltz(2555)}{fecha}{nsj.dltz(4863)}{nombre}{nsj.dltz(21440)}");
            }
            else if (string.Equals(mov.TipoMovimiento, nsj.dltz(11789)) && asegurado != null && asegurado.Activo)
            {
                // A movement of the new-worker type for an existing active worker is omitted. For
                // an existing inactive worker it falls through to a movement line instead.
                paquete.Omitidos.Add($"{nsj.dltz(21441)}{fecha}{nsj.dltz(4863)}{nombre}{nsj.dltz(21442)}");
            }
            else
            {
                // Reached for existing workers, inactive workers getting the new-worker type, and
                // repeat movements of workers added above; a null Sbc is written as 0.
                lineasMovimientos.Add(DispmagFormato.LineaMovimiento(
                    mov.RegistroPatronal, mov.Nss, mov.TipoMovimiento, mov.FechaMovimiento, mov.Sbc.GetValueOrDefault()));
                paquete.Incluidos.Add($"{DispmagFormato.Tipos.GetValueOrDefault(mov.TipoMovimiento)}{nsj.dltz(2555)}{fecha}{nsj.dltz(4863)}{nombre}");
            }
        }

        paquete.TotalAltas = lineasAsegurados.Count;
        paquete.TotalMovimientos = lineasMovimientos.Count;
        // The early return leaves Archivos and Pasos empty, so no readme is produced.
        if (paquete.Vacio) return paquete;

        // Steps are numbered consecutively, so with no new workers the movements step is 1; with
        // both kinds the steps are 1, 2 and 3.
        var paso = 1;
        if (lineasAsegurados.Count > 0)
        {
            paquete.Archivos.Add((ArchivosSuaFijos[0], DispmagFormato.UnirLineas(lineasAsegurados), true));
            paquete.Archivos.Add((ArchivosSuaFijos[1], DispmagFormato.UnirLineas(lineasAfiliacion), true));
            paquete.Pasos.Add($"{paso++}{nsj.dltz(21443)}{ArchivosSuaFijos[0]}{nsj.dltz(5236)}{lineasAsegurados.Count}{nsj.dltz(8764)}");
            paquete.Pasos.Add($"{paso++}{nsj.dltz(21444)}{ArchivosSuaFijos[1]}{nsj.dltz(5236)}{lineasAfiliacion.Count}{nsj.dltz(8764)}");
        }
        if (lineasMovimientos.Count > 0)
        {
            paquete.Archivos.Add((ArchivosSuaFijos[2], DispmagFormato.UnirLineas(lineasMovimientos), true));
            paquete.Pasos.Add($"{paso++}{nsj.dltz(21445)}{ArchivosSuaFijos[2]}{nsj.dltz(5236)}{lineasMovimientos.Count}{nsj.dltz(8764)}");
        }

        // The readme is built after all Pasos are added so it can list them; its date comes from
        // Fechas.MexicoCityHoy.
        var leeme = new StringBuilder();
        leeme.AppendLine($"{nsj.dltz(21446)}{sua.NombrePatron}{nsj.dltz(5236)}{sua.RegistroPatronal}{nsj.dltz(21447)}{Fechas.MexicoCityHoy().ToString(nsj.dltz(3100))}");
        leeme.AppendLine();
        leeme.AppendLine(nsj.dltz(21448));
        paquete.Pasos.ForEach(p => leeme.AppendLine(p));
        leeme.AppendLine();
        leeme.AppendLine(nsj.dltz(21449));
        leeme.AppendLine();
        leeme.AppendLine(nsj.dltz(21450));
        paquete.Incluidos.ForEach(i => leeme.AppendLine(i));
        if (paquete.Omitidos.Count > 0)
        {
            leeme.AppendLine();
            leeme.AppendLine(nsj.dltz(21451));
            paquete.Omitidos.ForEach(o => leeme.AppendLine(o));
        }
        leeme.AppendLine();
        leeme.AppendLine(nsj.dltz(21452));
        // The readme is always the last file and the only one added with false.
        paquete.Archivos.Add((ArchivosSuaFijos[3], leeme.ToString(), false));
        return paquete;
    }


    // =========================
    // VALIDAR SUA (presentados / rechazados)
    // =========================
    [HttpGet("validar-sua")]
    public async Task<IActionResult> ValidarSua()
    {
        try
        {
            var (presentados, rechazados) = await CruceSuaServicio.ContarPresentadosAsync(_cs.GetConexionZALSAZO());
            return Ok(new { success = true, presentados, rechazados });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(21453));
            return StatusCode(500, new { mensaje = nsj.dltz(12893) });
        }
    }


    // =========================
    // CRUZE SUA, estado local vs expediente IMSS
    // =========================
    [HttpGet("borrador-cruze-sua")]
    public async Task<IActionResult> BorradorCruceSua()
    {
        if (!PuedeAdministrar()) return StatusCode(403, new { mensaje = nsj.dltz(21454) });
        try
        {
            // The request-abort token lets CruzarAsync stop when the client disconnects. An
            // invalid result answers 200 with success false and its message.
            var (valido, msg, cruce, sua) = await CruceSuaServicio.CruzarAsync(_cs.GetConexionZALSAZO(), _log, Usuario, HttpContext.RequestAborted);
            if (!valido) return Ok(new { success = false, mensaje = msg });
            using var db = Db();
            var json = await MovimientosImssDatos.EjecutarJsonAsync(db, nsj.dltz(19762));
            // Null JSON is replaced before parsing, and a JsonElement is returned so the data is
            // embedded as structure rather than as a quoted string.
            return Ok(new { success = true, cruce = JsonSerializer.Deserialize<JsonElement>(json ?? nsj.dltz(9458)) });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(21455));
            return StatusCode(500, new { mensaje = nsj.dltz(12893) });
        }
    }

    /// <summary>
    /// The int route constraint means a non-numeric id never reaches this action.
    /// </summary>
    [HttpGet("borrador-cruze-sua-detalle/{id:int}")]
    public async Task<IActionResult> DescargarDetalleCruceSua(int id)
    {
        if (!PuedeAdministrar()) return StatusCode(403, new { mensaje = nsj.dltz(21454) });
        try
        {
            using var db = Db();
            // An id with no stored path answers 404.
            var (ruta, nombre) = await MovimientosImssDatos.ArchivoDetalleCruceAsync(db, id);
            if (ruta == null) return NotFound();
            var raiz = RaizDispmag();
            // GetFullPath resolves relative segments, so the StartsWith check with a trailing
            // separator accepts only files strictly inside the root. A path outside the root and a
            // missing file both answer 404.
            var resuelto = Path.GetFullPath(ruta);
            if (resuelto.StartsWith(raiz + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) && System.IO.File.Exists(resuelto))
            {
                var bytesDetalleCruzeSua = await System.IO.File.ReadAllBytesAsync(resuelto);
                // GetFileName strips any directories from the stored name before it is sent as the
                // download name.
                return File(bytesDetalleCruzeSua, nsj.dltz(16440), Path.GetFileName(nombre));
            }
            return NotFound();
        }
        catch (Exception ex)
        {
            _log.LogError(ex, nsj.dltz(21456));
            return StatusCode(500, new { mensaje = nsj.dltz(12893) });
        }
    }
}
