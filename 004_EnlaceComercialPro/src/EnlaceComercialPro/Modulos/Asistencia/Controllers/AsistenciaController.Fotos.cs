/*
 * Serves three kinds of staff photo from disk. Each endpoint reads a stored identifier from the
 * database, refuses callers outside their scope and returns a file only when its resolved path
 * begins with the expected folder. All three share FueraDeAlcanceAsync for the scope test. A path
 * that leaves the folder gets the same 404 as a missing file. Any exception is logged with the
 * requested id and answered with a bare 500.
 */
using System.Data;
using System.Data.Common;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    #region Endpoints
    [HttpGet("marcacion/{id}/foto")]
    public async Task<IActionResult> FotoMarcacion(long id)
    {
        try
        {
            using var db = Db();
            (string? ident, int expedienteId) = await Despacho.FotoMarcacionAsync(db, id, 0);
            // The record is read before the scope check because the expediente id comes from it,
            // so an unknown marcación gets 404 before any 403 is possible.
            if (Despacho.ReglaTexto(ident, 1))
                return NotFound();
            if (await FueraDeAlcanceAsync(db, expedienteId))
                return Forbid();
            char sep = Path.DirectorySeparatorChar;
            string carpeta = Despacho.ConcatenarSpans(Despacho.TextoTransformado(Despacho.ValorConfiguracion(_config, _personal.Empresa, 7), 0), new ReadOnlySpan<char>(in sep), 0);
            string archivo = Despacho.RecortarTexto(Despacho.ConcatenarTexto(carpeta, ident, 1), (int)nsh.dltr(365));
            // The case-insensitive prefix test keeps the resolved path inside carpeta; a path
            // outside it, or one failing the second check, gets the same 404 as a missing file.
            if (!archivo.StartsWith(carpeta, StringComparison.OrdinalIgnoreCase) || !Despacho.ReglaTexto(archivo, 3))
                return NotFound();
            Response.Headers[nsj.dltz(13497)] = Despacho.StringValuesDeTexto(nsj.dltz(18094), 0);
            return PhysicalFile(archivo, nsj.dltz(8880));
        }
        catch (Exception ex)
        {
            Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32888), new object[] { id }, 3);
            return StatusCode(500);
        }
    }

    [HttpGet("expediente/{expedienteId}/foto-persona")]
    public async Task<IActionResult> FotoPersona(int expedienteId)
    {
        try
        {
            using var db = Db();
            await db.OpenAsync();
            // This is checked before scope, so when it returns false every caller gets 404,
            // whatever their scope.
            if (!await TablaRostroAsync(db))
                return NotFound();
            // Scope is checked before the photo identifier is read, so a refused caller learns
            // nothing about whether a photo exists.
            if (await FueraDeAlcanceAsync(db, expedienteId))
                return Forbid();
            string? ident = await Despacho.TextoDeEmpleadoAsync(db, expedienteId, (int)nsh.dltr(57));
            if (Despacho.ReglaTexto(ident, 1))
                return NotFound();
            string raiz = RaizAsistencia();
            string archivo = Despacho.RecortarTexto(Despacho.ConcatenarTexto(raiz, ident, 1), (int)nsh.dltr(365));
            if (!archivo.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) || !Despacho.ReglaTexto(archivo, 3))
                return NotFound();
            Response.Headers[nsj.dltz(13497)] = Despacho.StringValuesDeTexto(nsj.dltz(32890), 0);
            // The content type is one of two values, chosen by the file's extension.
            return PhysicalFile(archivo, archivo.EndsWith(nsj.dltz(17693), StringComparison.OrdinalIgnoreCase) ? nsj.dltz(9499) : nsj.dltz(8880));
        }
        catch (Exception ex)
        {
            Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32891), new object[] { expedienteId }, 3);
            return StatusCode(500);
        }
    }

    [HttpGet("expediente/{expedienteId}/foto-explorador")]
    public async Task<IActionResult> FotoExplorador(int expedienteId)
    {
        try
        {
            using var db = Db();
            if (await FueraDeAlcanceAsync(db, expedienteId))
                return Forbid();
            (string? ident, string tipo) = await Despacho.FotoExpedienteAsync(db, expedienteId, 4);
            if (Despacho.ReglaTexto(ident, 1))
                return NotFound();
            char sep = Path.DirectorySeparatorChar;
            string carpeta = Despacho.ConcatenarSpans(Despacho.TextoTransformado(Despacho.RecortarTexto(Despacho.TextoDeCuatroTextos(Despacho.TextoDeConfiguracion(_config, (int)nsh.dltr(18)), nsj.dltz(17971), nsj.dltz(5428), Despacho.RecortarTexto(_personal.Empresa, (int)nsh.dltr(5880)), 1), (int)nsh.dltr(365)), 0), new ReadOnlySpan<char>(in sep), 0);
            // Unlike the other endpoints, the stored value is used as the path itself rather than
            // joined to a folder, so the prefix test below is the only link to carpeta.
            string archivo = Despacho.RecortarTexto(ident, (int)nsh.dltr(365));
            if (!archivo.StartsWith(carpeta, StringComparison.OrdinalIgnoreCase) || !Despacho.ReglaTexto(archivo, 3))
                return NotFound();
            // tipo is passed through only when it matches one of three accepted values; anything
            // else falls back to the default that FotoMarcacion always uses.
            string contentType = Despacho.TextosDistintos(tipo, nsj.dltz(8880), 1) || Despacho.TextosDistintos(tipo, nsj.dltz(9499), 1) || Despacho.TextosDistintos(tipo, nsj.dltz(9501), 1) ? tipo : nsj.dltz(8880);
            return PhysicalFile(archivo, contentType);
        }
        catch (Exception ex)
        {
            Despacho.RegistrarLogExcepcion(_log, ex, nsj.dltz(32889), new object[] { expedienteId }, 3);
            return StatusCode(500);
        }
    }
    #endregion

    private async Task<bool> FueraDeAlcanceAsync(IDbConnection? db, int expedienteId)
    {
        // A caller with _empleadoApp set may see only their own record: with 42, expediente 42 is
        // in scope and 43 is refused, and the scope set is never consulted.
        if (_empleadoApp > 0) return expedienteId != _empleadoApp;
        HashSet<int>? alcance = await AlcanceAsync(db);
        // A null scope set means the caller is unrestricted.
        if (alcance == null) return false;
        var jefeId = await Despacho.EnteroNuloDeIdAsync(db, expedienteId, 4);
        // A record with no jefe, or with a jefe missing from the scope set, counts as out of
        // scope.
        return jefeId == null || !alcance.Contains(jefeId.Value);
    }
}
