/*
 * The five hand-offs of the employee app, written from their caller (MovilAsistenciaController,
 * which builds this controller with ParaEmpleado) over the module's data classes: the employee's
 * week, their leave requests, a new leave request with an optional document, cancelling their own
 * pending request and asking for a forgotten punch (a manual punch that waits for HR's review).
 * Each one acts only on _empleadoApp and is no action of its own (internal, so it has no route).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Mvc;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    /// <summary>Estados de un justificante que el empleado todavía puede cancelar.</summary>
    private static readonly string[] EstadosPendientes = { "Solicitado", "Enviado" };
    /// <summary>
    /// 5 × 1024 × 1024 = 5,242,880 bytes, which is the 5 MB limit quoted in the rejection message
    /// of PermisoEmpleadoAsync.
    /// </summary>
    private const long MaxDocumentoApp = 5 * 1024 * 1024;
    /// <summary>
    /// Entries are lower-case because the uploaded file's extension is lower-cased before it is
    /// compared with them, so "SCAN.PDF" passes as ".pdf".
    /// </summary>
    private static readonly string[] ExtensionesDocumento = { ".pdf", ".jpg", ".jpeg", ".png" };

    /// <summary>
    /// Falls back to "app:" plus the employee id, e.g. "app:42", when no identity name exists; this
    /// value is recorded as the acting user on inserts and cancellations.
    /// </summary>
    private string UsuarioApp => User?.Identity?.Name ?? ("app:" + _empleadoApp);

    internal async Task<IActionResult> SemanaEmpleadoAsync(DateTime? fecha)
    {
        if (_empleadoApp <= 0) return SoloApp();
        var actual = Lunes(DateTime.Today);
        var lunes = Lunes(fecha ?? DateTime.Today);
        // Accepts only weeks from the current one back to exactly 7 × SemanasApp days earlier; a
        // future date or anything older is refused before the database is opened.
        if (lunes > actual || lunes < actual.AddDays(-7 * SemanasApp))
            return BadRequest(new { ok = false, mensaje = $"Solo puedes consultar la semana actual y las {SemanasApp} anteriores." });
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await TablasIncidenciasAsync(db)) return SinTabla();
            // Computes the seven days from lunes to lunes+6, narrowed to the app employee so only
            // their row needs picking out below.
            var s = await CalcularRangoAsync(db, lunes, lunes.AddDays(6), soloEmpleado: _empleadoApp);
            // anterior becomes null on the oldest allowed week and siguiente on the current week,
            // so the app's navigation cannot step outside the window checked above.
            return Ok(new
            {
                ok = true, s.Lunes, s.Domingo,
                fila = s.Filas.FirstOrDefault(f => f.Id == _empleadoApp),
                anterior = lunes > actual.AddDays(-7 * SemanasApp) ? lunes.AddDays(-7).ToString("yyyy-MM-dd") : null,
                siguiente = lunes < actual ? lunes.AddDays(7).ToString("yyyy-MM-dd") : null,
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia App: error al leer la semana del empleado {EmpleadoId}.", _empleadoApp);
            // The exception goes only to the log; the caller gets the generic MsgError text.
            return StatusCode(500, new { ok = false, mensaje = MsgError });
        }
    }

    internal async Task<IActionResult> SolicitudesEmpleadoAsync()
    {
        if (_empleadoApp <= 0) return SoloApp();
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await JustificantesDatos.TablasAsync(db)) return SinTabla();
            // Dapper fills the tuple by column position, so the SELECT order must match the tuple
            // order. Requests whose FechaFin falls before the same 7 × SemanasApp window are left
            // out, newest start first.
            var lista = await db.QueryAsync<(int Id, string Tipo, DateTime FechaInicio, DateTime FechaFin, string? Folio, string? Motivo, string Estado, string? DocRel)>(
                "SELECT JustificanteID, Tipo, FechaInicio, FechaFin, Folio, Motivo, Estado, DocRel FROM AS_Justificantes " +
                "WHERE ExpedienteID=@exp AND Activo=1 AND FechaFin>=@desde ORDER BY FechaInicio DESC",
                new { exp = _empleadoApp, desde = DateTime.Today.AddDays(-7 * SemanasApp) });
            return Ok(new
            {
                ok = true,
                maxPendientes = MaxPendientesApp,
                tipos = AsistenciaCalculo.TiposJustificante.Select(t => new { clave = t.Key, nombre = t.Value }),
                solicitudes = lista.Select(x => new
                {
                    id = x.Id, tipo = x.Tipo,
                    tipoTxt = AsistenciaCalculo.TiposJustificante.GetValueOrDefault(x.Tipo, x.Tipo),
                    desde = x.FechaInicio.ToString("yyyy-MM-dd"), hasta = x.FechaFin.ToString("yyyy-MM-dd"),
                    folio = x.Folio, motivo = x.Motivo, estado = x.Estado, conDocumento = x.DocRel != null,
                    puedeCancelar = EstadosPendientes.Contains(x.Estado),
                }),
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia App: error al listar las solicitudes del empleado {EmpleadoId}.", _empleadoApp);
            return StatusCode(500, new { ok = false, mensaje = MsgError });
        }
    }

    internal async Task<IActionResult> PermisoEmpleadoAsync(string? tipo, DateTime? inicio, DateTime? fin, string? folio, string? motivo, IFormFile? documento)
    {
        if (_empleadoApp <= 0) return SoloApp();
        // Matching is trimmed and case-insensitive, but the saved value is the dictionary's own
        // key, not the caller's spelling.
        var clave = AsistenciaCalculo.TiposJustificante.Keys.FirstOrDefault(k => string.Equals(k, (tipo ?? "").Trim(), StringComparison.OrdinalIgnoreCase));
        if (clave == null) return BadRequest(new { ok = false, mensaje = "Tipo de permiso no válido." });
        // Only the date parts count: a same-day request spans 0 days, and a span longer than
        // ReporteMaxDias days, a missing end or an end before the start is refused.
        if (inicio is null || fin is null || fin.Value.Date < inicio.Value.Date || (fin.Value.Date - inicio.Value.Date).TotalDays > ReporteMaxDias)
            return BadRequest(new { ok = false, mensaje = "Fechas del permiso no válidas." });
        // With no document the file name is empty, so ext is "" and the check below is skipped.
        var ext = Path.GetExtension(documento?.FileName ?? "").ToLowerInvariant();
        // Empty files are refused as well as oversized ones or any extension outside the list.
        if (documento != null && (documento.Length == 0 || documento.Length > MaxDocumentoApp || !ExtensionesDocumento.Contains(ext)))
            return BadRequest(new { ok = false, mensaje = "El documento debe ser PDF, JPG o PNG de hasta 5 MB." });
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await JustificantesDatos.TablasAsync(db)) return SinTabla();
            var pendientes = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM AS_Justificantes WHERE ExpedienteID=@exp AND Activo=1 AND Estado IN @estados",
                new { exp = _empleadoApp, estados = EstadosPendientes });
            // Counts active requests still in a pending state; reaching MaxPendientesApp answers
            // 429 and nothing is inserted.
            if (pendientes >= MaxPendientesApp)
                return StatusCode(429, new { ok = false, mensaje = $"Ya tienes {MaxPendientesApp} solicitudes pendientes." });
            var centro = await PersonalDatos.CentroDeAsync(db, _empleadoApp);
            // Folio is cut to 50 characters and motivo to 500; blank values are stored as null.
            // The request always starts as "Solicitado".
            var id = await JustificantesDatos.InsertarAsync(db, _empleadoApp, clave, inicio.Value.Date, fin.Value.Date,
                Recortar(folio, 50), Recortar(motivo, 500), "Solicitado", centro, UsuarioApp, null, null);
            // The file is written after the insert because its name comes from the new id; for
            // example, id 17 with ".pdf" becomes justificantes/17.pdf under the company's photo
            // root.
            if (documento != null)
            {
                var rel = Path.Combine("justificantes", id + ext);
                var ruta = Path.Combine(AsistenciaCalculo.RaizFotos(_config, _personal.Empresa), rel);
                Directory.CreateDirectory(Path.GetDirectoryName(ruta)!);
                // The using block closes the file before its relative path is recorded on the row.
                await using (var f = System.IO.File.Create(ruta)) await documento.CopyToAsync(f);
                // Without a browser-supplied content type, the generic binary type is stored.
                await JustificantesDatos.PonerDocumentoAsync(db, id, rel, documento.ContentType ?? "application/octet-stream");
            }
            return Ok(new { ok = true, id });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia App: error al guardar el permiso del empleado {EmpleadoId}.", _empleadoApp);
            return StatusCode(500, new { ok = false, mensaje = MsgError });
        }
    }

    internal async Task<IActionResult> CancelarPermisoEmpleadoAsync(int id)
    {
        if (_empleadoApp <= 0) return SoloApp();
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await JustificantesDatos.TablasAsync(db)) return SinTabla();
            // Ownership and state are checked on the loaded row before CancelarAsync runs.
            var j = await JustificantesDatos.ParaCancelarAsync(db, id);
            // Another employee's request answers like a missing one.
            if (j.ExpedienteID != _empleadoApp) return NotFound(new { ok = false, mensaje = "No encontrada." });
            // Only "Solicitado" or "Enviado" requests can be cancelled; any other state gets 400.
            if (!EstadosPendientes.Contains(j.Estado))
                return BadRequest(new { ok = false, mensaje = "Sólo puedes cancelar tus solicitudes pendientes." });
            await JustificantesDatos.CancelarAsync(db, id, UsuarioApp, "Cancelada por el empleado.");
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia App: error al cancelar el permiso {Id}.", id);
            return StatusCode(500, new { ok = false, mensaje = MsgError });
        }
    }

    internal async Task<IActionResult> OlvideChecarEmpleadoAsync(string? tipo, DateTime? fechaHora, string? motivo)
    {
        if (_empleadoApp <= 0) return SoloApp();
        // The type is upper-cased for the Tipos check and then saved lower-cased in the insert
        // below.
        tipo = (tipo ?? "").Trim().ToUpperInvariant();
        if (!AsistenciaCalculo.Tipos.Contains(tipo) || fechaHora is null)
            return BadRequest(new { ok = false, mensaje = "Tipo de marca o fecha no válidos." });
        // The allowed window runs from the Monday of the previous week, Lunes(today) minus 7 days,
        // up to the present moment; future times are refused.
        if (fechaHora.Value > DateTime.Now || fechaHora.Value < Lunes(DateTime.Today).AddDays(-7))
            return BadRequest(new { ok = false, mensaje = "Sólo puedes pedir marcas de esta semana o de la anterior." });
        try
        {
            using var db = Db();
            await db.OpenAsync();
            if (!await ChecadasDatos.TablasAsync(db)) return SinTabla();
            var dia = fechaHora.Value.Date;
            // Only that calendar day's punches are read for the duplicate check.
            var marcas = await ChecadasDatos.UltimasAsync(db, _empleadoApp, dia, dia);
            // Counts as a duplicate when a punch of the same type lies less than one minute away
            // in either direction; 08:00:30 against 08:01:10 is 40 seconds apart, so it is
            // rejected.
            if (marcas.Any(m => string.Equals(m.Tipo, tipo, StringComparison.OrdinalIgnoreCase) && Math.Abs((m.Cuando - fechaHora.Value).TotalMinutes) < 1))
                return BadRequest(new { ok = false, mensaje = $"Ya existe esa marca a las {fechaHora:HH:mm}." });
            var centro = await PersonalDatos.CentroDeAsync(db, _empleadoApp);
            await ChecadasDatos.InsertarManualAsync(db, _empleadoApp, fechaHora.Value, tipo.ToLowerInvariant(), centro, null,
                "Solicitud desde la App" + (Recortar(motivo, 400) is { } m2 ? ": " + m2 : ""), UsuarioApp);
            return Ok(new { ok = true, mensaje = "Solicitud enviada; queda en revisión." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Asistencia App: error al pedir la marca olvidada del empleado {EmpleadoId}.", _empleadoApp);
            return StatusCode(500, new { ok = false, mensaje = MsgError });
        }
    }

    /// <summary>
    /// Trims, turns null or blank into null and truncates to max characters; "  abcd  " with max 2
    /// gives "ab".
    /// </summary>
    private static string? Recortar(string? s, int max)
    {
        s = s?.Trim();
        return string.IsNullOrEmpty(s) ? null : s.Length > max ? s[..max] : s;
    }
}
