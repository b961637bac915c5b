/*
 * Records an approved budget per axis (area or plant), year and month, and reads the current
 * month's approved and committed amounts for a plant. GuardarPresupuesto validates the request and
 * opens one connection. On it, it checks the module table and the ERP mapping, reads the prior
 * amount, deletes or upserts the row, then writes an audit entry.
 * LeerAprobadoYComprometidoMesAsync works on a connection the caller has already opened.
 */
using System.Globalization;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    // ================================================================
    // POST api/compras-flujo/presupuesto — captura de un importe aprobado
    // ================================================================
    /// <summary>
    /// Registra el presupuesto aprobado de un eje/mes: monto, comentario y quién. Upsert por la clave
    /// (eje, id_eje, anio, mes); un monto que redondea a cero borra la fila. Cada cambio queda
    /// auditado con el valor anterior y el nuevo.
    /// </summary>
    [HttpPost("presupuesto")]
    public async Task<IActionResult> GuardarPresupuesto([FromBody] PresupuestoGuardarReq req)
    {
        // EjeValido yields null for an unknown axis, and req?.Eje lets a null body reach the
        // combined check instead of throwing.
        var eje = EjeValido(req?.Eje);
        if (req == null || eje == null)
            return BadRequest(new { ok = false, error = "Eje de presupuesto inválido." });
        if (req.Anio < 2000 || req.Anio > 2100 || req.Mes < 1 || req.Mes > 12)
            return BadRequest(new { ok = false, error = "Año o mes fuera de rango." });
        // Only positive amounts pass here, so the delete branch is reached only when rounding to
        // two decimals gives zero, e.g. 0.004 becomes 0.00.
        if (req.Monto <= 0 || req.Monto > 999_999_999.99m)
            return BadRequest(new { ok = false, error = "El monto aprobado debe ser mayor a cero." });
        var comentario = (req.Comentario ?? "").Trim();
        // A long comment is cut to its first 300 characters after trimming rather than rejected.
        if (comentario.Length > 300) comentario = comentario[..300];

        try
        {
            using var db = new SqlConnection(_connectionString);
            await db.OpenAsync();
            // A missing table returns HTTP 200 with ok=false, not an error status.
            if (!await PresupuestoFlujoDb.ExisteTablaAsync(db))
                return Ok(new { ok = false, error = "Módulo no disponible en esta instancia." });
            if (!await PresupuestoCatalogoDb.ExisteMappingAsync(db, eje, req.IdEje))
                return NotFound(new { ok = false, error = eje == PresupuestoCatalogoDb.EjeArea ? "El área no existe en el ERP." : "La planta no existe en el ERP." });

            // Falls back to an empty string when there is no identity name; this value is both
            // stored as approver and audited.
            var aprobadoPor = User.Identity?.Name ?? "";
            var monto = Math.Round(req.Monto, 2);

            // Read before the write so the audit can show old and new values; null means there was
            // no prior entry.
            var aprobadoAnterior = await PresupuestoFlujoDb.LeerAprobadoAsync(db, eje, req.IdEje, req.Anio, req.Mes);
            if (monto == 0)
                await PresupuestoFlujoDb.BorrarPresupuestoAsync(db, eje, req.IdEje, req.Anio, req.Mes);
            else
                await PresupuestoFlujoDb.UpsertPresupuestoAsync(db, eje, req.IdEje, req.Anio, req.Mes,
                    monto, comentario, aprobadoPor);

            var anteriorTexto = aprobadoAnterior.HasValue
                ? aprobadoAnterior.Value.ToString("0.00", CultureInfo.InvariantCulture)
                : "(ninguno)";
            var nuevoTexto = monto == 0 ? "(eliminado)" : monto.ToString("0.00", CultureInfo.InvariantCulture);
            // The month is zero-padded, giving a key like area/7/year-03, followed by old → new
            // with two decimals in invariant culture.
            await H1Auditoria.RegistrarAsync(db, aprobadoPor, EventoValidado.ComprasFlujoGuardarPresupuesto,
                $"{eje}/{req.IdEje}/{req.Anio}-{req.Mes:00}: {anteriorTexto} → {nuevoTexto}",
                H1Auditoria.ObtenerIp(HttpContext), null);
            return Ok(new { ok = true });
        }
        catch (Exception ex)
        {
            // Any failure, including one in the audit after the row was written, reaches this 500
            // response.
            _logger.LogError(ex, "GuardarPresupuesto falló");
            return StatusCode(500, new { ok = false, error = "Error al guardar el presupuesto. Revise los logs del servicio." });
        }
    }

    /// <summary>
    /// Aprobado y comprometido del mes en curso de una planta; null si el módulo no está disponible
    /// o el mes no tiene un aprobado mayor a cero.
    /// </summary>
    private static async Task<(decimal, decimal)?> LeerAprobadoYComprometidoMesAsync(SqlConnection db, int idPlanta)
    {
        if (!await PresupuestoFlujoDb.ExisteTablaAsync(db))
            return null;

        // The month comes from DescargaFlujoDb.DateTimeColombia, so month boundaries follow that
        // helper's clock.
        var hoy = DescargaFlujoDb.DateTimeColombia();
        var inicioMes = new DateTime(hoy.Year, hoy.Month, 1);
        var aprobado = await PresupuestoFlujoDb.LeerAprobadoPlantaAsync(db, idPlanta, hoy.Year, hoy.Month);
        // Null, zero and negative values all count as having no budget.
        if (!(aprobado > 0))
            return null;

        // Only "Requisición" consumption is read, from the first of this month to the first of
        // next month.
        var consumo = await PresupuestoConsumoDb.LeerConsumoAsync(
            db, "Requisición", inicioMes, inicioMes.AddMonths(1), idPlanta);
        // Only the first row is used, and no rows means a committed amount of 0.
        var fila = consumo.FirstOrDefault();
        return (aprobado.Value, fila?.Comprometido ?? 0m);
    }
}
