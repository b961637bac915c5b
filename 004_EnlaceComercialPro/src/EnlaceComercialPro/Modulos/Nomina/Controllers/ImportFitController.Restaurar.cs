/*
 * Restores a pay period's saved rows after validating the request, confirming on an open
 * connection that the period belongs to the active company, and checking two closed flags. Column
 * lists for the two main tables are read before the transaction. Inside one transaction the
 * availability and second closed checks run again. Earlier loads are then deleted by type, the
 * tables are copied, and the period is updated and given state 4. Only after commit is the action
 * logged and the two counts returned as JSON.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    [NonAction]
    public async Task<IActionResult> PeriodoCierre(int idPeriodo)
    {
        await AsegurarTenantAsync();
        // Stops before any database work when T is unresolved.
        if (!T.Resolved) return BadRequest(new { error = "Tenant requerido." });
        if (idPeriodo <= 0) return BadRequest(new { error = "Periodo requerido." });

        using var con = Cpq();
        await con.OpenAsync();
        if (!await NominaDatos.PeriodoExisteEnTablaAsync(con, TextosCifrados.Obtener(22822), idPeriodo, null, 0))
            return BadRequest(new { error = "El periodo seleccionado no pertenece a la empresa activa." });
        if (await NominaDatos.PeriodoCerradoAsync(con, idPeriodo, 0))
            return BadRequest(new { error = "El periodo está cerrado. No se autoriza reimportación." });
        if (await NominaDatos.PeriodoSicofiCerradoAsync(con, idPeriodo, null, 0))
            return BadRequest(new { error = "El periodo en SICOFI está cerrado. No se autoriza reimportación." });
        // These reads pass no transaction because they happen before one is opened. The optional
        // tables read their columns later, inside the transaction.
        var colTN = await ColumnasAsync(con, TextosCifrados.Obtener(22822), null);
        var colD = await ColumnasAsync(con, TextosCifrados.Obtener(22824), null);
        using var tra = (SqlTransaction)await con.BeginTransactionAsync();

        if (!await NominaDatos.PeriodoDisponibleAsync(con, tra, idPeriodo, 0))
        {
            tra.Rollback();
            return BadRequest(new { error = "El periodo no está disponible para import FIT." });
        }
        // The closed check is repeated with the transaction so the decision shares its context
        // with the writes that follow.
        if (await NominaDatos.PeriodoSicofiCerradoAsync(con, idPeriodo, tra, 0))
        {
            tra.Rollback();
            return BadRequest(new { error = "El periodo en SICOFI está cerrado. No se autoriza reimportación." });
        }
        // Earlier rows of this type are removed before the copies run.
        await NominaDatos.EliminarPorTipoAsync(con, tra, idPeriodo, (int)ValoresCifrados.Obtener(57));
        var movimientos = await NominaDatos.CopiarTablaAsync(con, tra, TextosCifrados.Obtener(22822), colTN, idPeriodo, 0);
        var incidencias = await NominaDatos.CopiarTablaAsync(con, tra, TextosCifrados.Obtener(22824), colD, idPeriodo, 0);
        if (await NominaDatos.PeriodoExisteEnTablaAsync(con, TextosCifrados.Obtener(22825), idPeriodo, tra, 0))
        {
            var colVar = await ColumnasAsync(con, TextosCifrados.Obtener(22825), tra);
            await NominaDatos.EliminarPorTipoAsync(con, tra, idPeriodo, (int)ValoresCifrados.Obtener(47));
            // The incidence count adds both tables; for example, 120 copied earlier plus 30 here
            // returns 150.
            incidencias += await NominaDatos.CopiarTablaAsync(con, tra, TextosCifrados.Obtener(22825), colVar, idPeriodo, 0);
        }
        await NominaDatos.ActualizarPeriodoAsync(con, idPeriodo, tra, 0);
        if (await NominaDatos.PeriodoExisteEnTablaAsync(con, TextosCifrados.Obtener(22823), idPeriodo, tra, 0))
        {
            var colIMSS = await ColumnasAsync(con, TextosCifrados.Obtener(22823), tra);
            await NominaDatos.EliminarPorTipoAsync(con, tra, idPeriodo, (int)ValoresCifrados.Obtener(48));
            // The copied count is discarded, so these rows never appear in the response.
            await NominaDatos.CopiarTablaAsync(con, tra, TextosCifrados.Obtener(22823), colIMSS, idPeriodo, 0);
        }
        await NominaDatos.RegistrarEstadoAsync(con, tra, idPeriodo, 4);
        await NominaDatos.EliminarPorTipoAsync(con, tra, idPeriodo, (int)ValoresCifrados.Obtener(58));
        // If an exception occurs before this line, disposing the uncommitted transaction rolls
        // back every delete and copy.
        tra.Commit();

        // Logging runs only after a successful commit.
        Bitacora(TextosCifrados.Obtener(23058), idPeriodo, $"{movimientos}{TextosCifrados.Obtener(23031)}{incidencias}{TextosCifrados.Obtener(23059)}");

        return Json(new { ok = true, movimientosRestaurados = movimientos, incidenciasRestauradas = incidencias });
    }
}
