/*
 * The action POST mis-justificantes carried from part .41, which stays out of the build (its other
 * action, GET asistencia-dia, reads day rows of another generation: the assigned day rule and the
 * open/pending day context exist nowhere). No other action serves this route. Written from its
 * caller: GuardarJustificanteCoreAsync, which saves the app employee's own justification as pending
 * through the app's leave filing (PermisoEmpleadoAsync: type, dates, document, the pending cap).
 * Part .41 checked the type against TiposEmpleado, which in this class is the employee-category
 * list; the check is pointed at the justification types (AsistenciaCalculo.TiposJustificante).
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>JSON de la app móvil: el empleado registra un justificante propio, que queda siempre pendiente.</summary>
    [HttpPost("mis-justificantes")]
    public async Task<IActionResult> MisJustificantes(string tipo, DateTime? inicio, DateTime? fin, string? folio, string? motivo, IFormFile? documento)
    {
        // Only callers with a positive _empleadoApp go on, and ExpedienteId is always taken
        // from it, never from the request.
        if (_empleadoApp <= 0) return SoloApp();
        // A null tipo counts as empty, and the check trims and upper-cases it, so stray spaces
        // or casing do not fail it; the untrimmed tipo is still what gets saved.
        if (!AsistenciaCalculo.TiposJustificante.Keys.Any(k => k.ToUpperInvariant() == (tipo ?? "").Trim().ToUpperInvariant()))
            return BadRequest(new { ok = false, mensaje = "Tipo inválido." });
        // A non-null result from TopePendientesAsync becomes the response and refuses the
        // filing; an exception there returns 503 before anything is saved.
        try { var tope = await TopePendientesAsync(); if (tope != null) return tope; } catch (Exception ex) { _log.LogError(ex, "Asistencia.mis-justificantes.tope {Empleado}", _empleadoApp); return StatusCode(503, new { ok = false, mensaje = "Sin conexión a la base de datos." }); }
        return await GuardarJustificanteCoreAsync(new JustificanteForm
        {
            ExpedienteId = _empleadoApp, Tipo = tipo, Inicio = inicio, Fin = fin,
            Folio = folio, Motivo = motivo
        }, documento, forzarPendiente: true);
    }

    /// <summary>
    /// Guarda el justificante del empleado de la App: siempre queda pendiente ("Solicitado") y a su
    /// propio expediente, como el permiso de la App.
    /// </summary>
    private Task<IActionResult> GuardarJustificanteCoreAsync(JustificanteForm f, IFormFile? documento, bool forzarPendiente)
        => PermisoEmpleadoAsync(f.Tipo, f.Inicio, f.Fin, f.Folio, f.Motivo, documento);
}
