/*
 * Reads two fixed-width text files uploaded with a payroll period id: a movement file (pd) and an
 * incident file (dh). Each file is decoded as Windows-1252 and each line becomes a MovFit or
 * IncFit row. Index checks the period against guards, loads the employee, concept and
 * incident-type catalogs into lookup dictionaries, and writes every row it can match inside one
 * SQL transaction, optionally clearing earlier imported data first. After the commit it may run
 * the period calculation, then gathers negative net pay alerts and all unmatched items and
 * warnings into one JSON reply.
 */
using System.Globalization;
using System.Text;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using static EnlaceComercialPro.Modulos.Nomina.Servicios.PeriodoNomina;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers {

    public partial class ImportFitController : Controller {

        [NonAction]
        public async Task<IActionResult> Index(int idPeriodo, IFormFile? pd, IFormFile? dh, bool limpiar = false, bool calcular = false) {
            await AsegurarTenantAsync();
            if (!T.Resolved) return BadRequest(new { error = "nomina.importar-fit.sin-tenant" });
            if (idPeriodo <= 0) return BadRequest(new { error = "nomina.importar-fit.sin-periodo" });

            // A missing or empty file reads as an empty string and parses to no rows, so either
            // file may be sent alone; the request is rejected only when both yield nothing.
            var pdText = await Leer(pd); var dhText = await Leer(dh);
            var movimientos = ParsePD(pdText); var incidencias = ParseDH(dhText);
            if (movimientos.Count == 0 && incidencias.Count == 0)
                return BadRequest(new { error = "nomina.importar-fit.sin-filas" });

            using var cn = Cpq();
            await cn.OpenAsync();
            // Read-only and test periods are refused before any catalog is loaded or any
            // transaction is opened.
            if (await NominaPeriodoGuard.EsSoloLecturaAsync(cn, idPeriodo))
                return BadRequest(new { error = "nomina.importar-fit.periodo-bloqueado" });
            if (await NominaPeriodoGuard.EsPruebaAsync(cn, idPeriodo, null))
                return BadRequest(new { error = "nomina.importar-fit.no-en-prueba" });
            // Codes are trimmed here as well as in the parsers, so padded catalog codes still
            // match; a code repeated in the catalog makes ToDictionary throw.
            var empCod = (await EmpleadosCatalogoAsync(cn))
                .ToDictionary(r => ((string)r.CodigoEmpleado).Trim(), r => (int)r.IdEmpleado);
            var incKey = (await IncidenciaCatalogoAsync(cn))
                .ToDictionary(r => (((string)r.TipoIncidencia).Trim(), (int)r.NumeroIncidencia), r => (int)r.IdTipoIncidenciaNomina);
            // Names are grouped without regard to case and the first id of each group wins, so
            // "Baja" and "BAJA" resolve to one type; a null name becomes the empty key.
            var incNombre = (await TipoIncidenciaCatalogoAsync(cn))
                .GroupBy(r => ((string?)r.Nombre ?? "").Trim(), StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => (int)g.First().IdTipoIncidenciaNomina, StringComparer.OrdinalIgnoreCase);

            var impMov = 0; var impInc = 0; var sinEmp = new HashSet<string>();
            var sinConc = new HashSet<string>();
            var sinTipo = new HashSet<string>();
            using var tx = (SqlTransaction)await cn.BeginTransactionAsync();
            // The editable and test checks run again with the transaction just before writing; on
            // failure the rollback leaves nothing written.
            if (!await PeriodoEditableAsync(cn, tx, idPeriodo)) {
                tx.Rollback();
                return BadRequest(new { error = "nomina.importar-fit.periodo-no-editable" });
            }
            if (await NominaPeriodoGuard.EsPruebaAsync(cn, idPeriodo, tx)) {
                tx.Rollback();
                return BadRequest(new { error = "nomina.importar-fit.no-en-prueba" });
            }
            await PrepararTablasAsync(cn, idPeriodo, tx);
            // With limpiar set, earlier imported data for the period is removed in the same
            // transaction, so a later failure also undoes the cleanup.
            if (limpiar) await LimpiarImportadoAsync(cn, tx, idPeriodo);
            foreach (var m in movimientos) {
                if (!empCod.TryGetValue(m.codigo, out var ide)) { sinEmp.Add(m.codigo); continue; }
                // The key pairs the type letter with the number, e.g. tipo 'A' and numero 12 give
                // ("A", 12); if that key is absent, "A12" is recorded as an unknown concept and
                // the row is skipped.
                if (!incKey.TryGetValue((m.tipo.ToString(), m.numero), out var idt)) { sinConc.Add($"{m.tipo}{m.numero}"); continue; }
                await GuardarMovimientoAsync(cn, tx, idPeriodo, ide, idt, m.importe);
                impMov++;
            }
            foreach (var i in incidencias) {
                if (!empCod.TryGetValue(i.codigo, out var ide)) { sinEmp.Add(i.codigo); continue; }
                if (!incNombre.TryGetValue(i.nombre, out var idt)) { sinTipo.Add(i.nombre); continue; }
                await GuardarIncidenciaAsync(cn, tx, idPeriodo, ide, idt, i.fecha, i.valor);
                impInc++;
            }
            // The inserts become permanent only here; an exception in either loop leaves the
            // transaction uncommitted.
            tx.Commit(); tx.Dispose();

            object? salida = null; string? bloqueo = null;
            var avisosCalculo = new List<(string, string, string)>();
            // The calculation runs after the commit, so a PeriodoBloqueadoException only fills
            // avisoCalculo and the imported rows stay saved; other exceptions propagate.
            if (calcular) {
                try {
                    var c = await CalcularAsync(cn, idPeriodo, false);
                    salida = new { empleados = c.Item1, conIncidencias = c.Item2, sueldo = c.Item3, neto = c.Item4 };
                    avisosCalculo = c.Item5;
                } catch (PeriodoBloqueadoException ex) { bloqueo = ex.Message; }
            }
            // Negative net alerts are queried whether or not calcular was set.
            var alertas = (await NetoNegativoAsync(cn, idPeriodo))
                .Select(r => new { codigo = ((string)r.CodigoEmpleado).Trim(), nombre = (string)r.Nombre, neto = (decimal)r.Neto })
                .ToList();
            var noProcesados = new List<object>();
            foreach (var k in sinEmp)
                noProcesados.Add(new { tipo = "empleado", clave = k, nombre = "", motivo = "Empleado no encontrado" });
            foreach (var k in sinConc)
                noProcesados.Add(new { tipo = "concepto", clave = k, nombre = "", motivo = "Concepto no encontrado" });
            foreach (var k in sinTipo)
                noProcesados.Add(new { tipo = "incidencia", clave = k, nombre = "", motivo = "Incidencia sin tipo asociado" });
            foreach (var a in avisosCalculo)
                noProcesados.Add(new { tipo = "calculo", clave = a.Item1, nombre = a.Item2, motivo = a.Item3 });
            foreach (var aviso in _avisosFormulas)
                noProcesados.Add(new { tipo = "formula", clave = "", nombre = "", motivo = aviso });
            // empleadosNoEncontrados is cut to 15 codes, while noProcesados carries every
            // unmatched item plus the calculation and formula warnings.
            return Json(new { ok = true, movimientosImportados = impMov, incidenciasImportadas = impInc,
                empleadosNoEncontrados = sinEmp.Take(15), conceptosNoEncontrados = sinConc, incidenciasNoMapeadas = sinTipo,
                noProcesados,
                calculo = salida, avisoCalculo = bloqueo,
                alertasNetoNegativo = alertas });
        }
    }
}
