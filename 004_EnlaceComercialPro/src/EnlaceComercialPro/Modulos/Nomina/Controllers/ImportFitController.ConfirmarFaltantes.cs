/*
 * Handles a POST for one period. It refuses the request when the portal scope or tenant can't be
 * settled, the id isn't positive, or the user lacks write rights on the period or its people. It
 * then reads the period configuration and checks the threshold. The generation of missing entries,
 * the recalculation and the approval action all run on one connection and one transaction,
 * committed together, and the log entry is written only after the commit.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Filters;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    [HttpPost("confirmar")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> Confirmar(int idPeriodo)
    {
        if (!AfectarPortalPermitido) return BadRequest(new { error = "El motor Relojes no tiene alcance a un Portal Web determinado." });
        // The tenant must be resolved here before T.Resolved is tested.
        await AsegurarTenantAsync();
        if (!T.Resolved) return BadRequest(new { error = "No se pudo determinar el Portal Web." });
        if (idPeriodo <= 0) return BadRequest(new { error = "Selecciona una nómina (periodo) a la que importar." });

        using SqlConnection conn = Cpq();
        await conn.OpenAsync();

        // These checks pass no transaction; they run on the plain open connection.
        if (await NominaSeguridadPeriodoService.NominaEscrituraSoloLecturaAsync(conn, idPeriodo))
            return BadRequest(new { error = "Las lecturas de este periodo están bloqueadas a tu usuario." });
        if (!await NominaSeguridadPeriodoService.PersonasEscrituraPermitidaAsync(conn, idPeriodo, null))
            return BadRequest(new { error = "Pertenecen a sucursales/centros de costo restringidos a tu usuario." });

        dynamic? cfg = await NominaReloj.GetConfiguracionInternoDictAsync(conn, idPeriodo, 12);
        if (cfg == null) return BadRequest(new { error = "No hay configuración de nómina." });

        int idArea = (int)cfg.PeriodoFaltas_AreaReceptoraID;
        int umbral = (int)cfg.DiasPrevistosAsistenciaPorDebajoPeriodoFaltas;
        // Only 1 through 12 inclusive pass; for example 12 is accepted and 13 returns BadRequest.
        if (umbral < 1 || umbral > 12)
            return BadRequest(new { error = $"El umbral de asistencia ({umbral}%) está fuera de rango (1..44)." });

        // This early check without a transaction is repeated inside the transaction below, next to
        // the writes.
        if (!await NominaReloj.ImportacionPermitidaAsync(conn, idPeriodo, null))
            return BadRequest(new { error = "Ya se generaron nóminas en este periodo — no se permite calcular los faltantes de nuevo." });

        using SqlTransaction tx = (SqlTransaction)await conn.BeginTransactionAsync();
        // Each failed check rolls back explicitly before returning, so nothing from the
        // transaction persists.
        if (!await NominaReloj.ProcesoPermiteOperarAsync(conn, tx, idPeriodo))
        { tx.Rollback(); return BadRequest(new { error = "La corrección de faltantes no está permitida en el estado actual del periodo." }); }
        if (!await NominaSeguridadPeriodoService.PersonasEscrituraPermitidaAsync(conn, idPeriodo, tx))
        { tx.Rollback(); return BadRequest(new { error = "No se pudo registrar la eliminación de faltantes en Auditoría Nómina." }); }
        if (!await NominaReloj.ImportacionPermitidaAsync(conn, idPeriodo, tx))
        { tx.Rollback(); return BadRequest(new { error = "El cálculo de faltantes no está permitido en el estado actual del periodo." }); }
        int creados = await NominaReloj.GenerarFaltantesPeriodoAsync(conn, tx, idPeriodo, idArea, umbral, -1);
        // If generation, recalculation or the approval action throws, Commit is never reached and
        // disposing the uncommitted transaction rolls it back.
        await NominaReloj.RecalcularPeriodoAsync(conn, tx, idPeriodo, false);
        await NominaReloj.AccionAprobacionAsync(conn, tx, idPeriodo, AccionesAprobacion.NominaCalculada);
        tx.Commit();
        // Logging runs after the commit, outside the transaction.
        Bitacora("ReloJesFit: faltantes recalculados",
            idPeriodo, $"Umbral {umbral}% | Área {idArea} | Creados {creados}");
        // The response carries umbral under mes and the generated count under
        // acumuladosRevertidos.
        return Json(new { ok = true, mes = umbral, acumuladosRevertidos = creados });
    }
}
