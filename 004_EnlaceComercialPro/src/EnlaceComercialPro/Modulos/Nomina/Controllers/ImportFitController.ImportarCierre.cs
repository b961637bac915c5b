/*
 * Moves one time-and-attendance closure into the payroll period it maps to. The action validates
 * the closure, merges it with its siblings, rejects closed or already-carded periods and stops if
 * any employee, incident type or concept is missing from the catalogues. All payroll writes
 * (period recheck, registry sync, fixed concepts, incidents, movements) share one SqlTransaction.
 * Disability cards are registered through Ecp() only after commit. The payroll is then
 * recalculated and the import logged, and counts plus warnings gathered in _avisosFormulas come
 * back as JSON.
 */
using EnlaceComercialPro.Modulos.Nomina.Datos;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

public partial class ImportFitController : Controller
{
    [HttpPost]
    public async Task<IActionResult> Importar(int idCierre)
    {
        try
        {
            // A non-null error result from validation is returned to the client unchanged, so fi
            // is used only after a successful check.
            var (fi, errValidacion) = await ValidarCierreAsync(idCierre);
            if (errValidacion != null) return errValidacion;

            // Incidents and movements come from the merged closure rather than fi alone, and the
            // merge warnings are kept for the response.
            var (incs, movs, avisosCombinar, _) = await CombinarConHermanosAsync(fi);

            // Employee codes come from fi.Resumen; an empty set stops the request before any
            // connection is opened.
            var codigos = CodigosDelCierre(fi.Resumen);
            if (codigos.Count == 0)
                return BadRequest(new { mensaje = "El cierre FIT no contiene empleados." });

            using var cn = Cpq();
            await cn.OpenAsync();

            var (idPeriodo, errPeriodo) = await PeriodoDeCierreAsync(cn, fi);
            if (errPeriodo != null) return BadRequest(new { mensaje = errPeriodo });
            // These checks are repeated inside the transaction below because the period can change
            // between here and the start of the writes.
            if (await ImportFitDatos.PeriodoCerradoAsync(cn, idPeriodo))
                return BadRequest(new { mensaje = "El periodo de pago de destino está cerrado." });
            if (await ImportFitDatos.TieneTarjetasAsync(cn, idPeriodo, null))
                return BadRequest(new { mensaje = "Ya hay tarjetas en el periodo de destino." });

            // GroupBy followed by First keeps the first id when a code appears twice, so
            // ToDictionary cannot fail on duplicate keys.
            var empMap = (await ImportFitDatos.CatalogoAsync(cn, 3))
                .GroupBy(x => x.Item2)
                .ToDictionary(g => g.Key, g => g.First().Item1);
            // Keys are the trimmed type text and number, matching lookups such as ("P", 15) built
            // from a movement's tipo and numero.
            var conMap = (await ImportFitDatos.ConceptosAsync(cn))
                .GroupBy(x => (x.Item2.Trim(), x.Item3))
                .ToDictionary(g => g.Key, g => g.First().Item1);
            // Incident names are matched ignoring case, and a null name becomes an empty key, so
            // "Falta" and "FALTA" resolve to the same id.
            var incMap = (await ImportFitDatos.CatalogoAsync(cn, 4))
                .GroupBy(x => (x.Item2 ?? "").Trim(), StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First().Item1, StringComparer.OrdinalIgnoreCase);

            // Every missing code is reported in a single message instead of failing on the first
            // one.
            var empleadosFaltantes = codigos.Concat(incs.Select(i => i.codigo)).Distinct().Where(c => !empMap.ContainsKey(c)).ToList();
            if (empleadosFaltantes.Count > 0)
                return BadRequest(new { mensaje = "Empleados del cierre FIT sin alta en nómina: " + string.Join(", ", empleadosFaltantes) });

            var incidenciasFaltantes = incs.Select(i => i.nombre).Distinct().Where(n => !incMap.ContainsKey(n)).ToList();
            if (incidenciasFaltantes.Count > 0)
                return BadRequest(new { mensaje = "Incidencias del cierre FIT sin alta en nómina: " + string.Join(", ", incidenciasFaltantes) });

            // Each code is known to be in empMap after the check above, and ids keeps the order of
            // codigos.
            var ids = codigos.Select(c => empMap[c]).ToList();
            // Only movement concepts that exist are collected here; unknown ones are reported
            // further down.
            var conceptosSistema = new HashSet<int>(movs
                .Where(m => conMap.ContainsKey((m.tipo.ToString(), m.numero)))
                .Select(m => conMap[(m.tipo.ToString(), m.numero)]));

            bool conceptosFijos = false;
            using (var ecp = Ecp())
            {
                var cfg = (await ImportFitDatos.ConfiguracionAsync(ecp)).ToDictionary(x => x.Item1, x => x.Item2);
                // With both options off, FitConcepto8 is removed so it falls back to its default 0
                // and adds nothing; with either on, a missing or blank value becomes "1".
                if (!ImportFitDatos.OpcionActiva(cfg, "FitOpcion1") && !ImportFitDatos.OpcionActiva(cfg, "FitOpcion2"))
                    cfg.Remove("FitConcepto8");
                else if (!cfg.ContainsKey("FitConcepto8") || string.IsNullOrWhiteSpace(cfg["FitConcepto8"]))
                    cfg["FitConcepto8"] = "1";

                // Each key names a "P" concept number. A configured integer wins, and a missing or
                // non-numeric value uses the default, e.g. an unset FitConcepto1 gives ("P", 15).
                foreach (var (clave, porDefecto) in new (string, int)[]
                {
                    ("FitConcepto1", 15),
                    ("FitConcepto2", 0),
                    ("FitConcepto3", 5),
                    ("FitConcepto4", 6),
                    ("FitConcepto5", 19),
                    ("FitConcepto6", 20),
                    ("FitConcepto7", 10),
                    ("FitConcepto8", 0)
                })
                {
                    // FitConcepto7 is considered only when FitModoConcepto7 is exactly "S".
                    if (clave != "FitConcepto7" || (cfg.TryGetValue("FitModoConcepto7", out var modo) && modo == "S"))
                    {
                        int numero = cfg.TryGetValue(clave, out var valor) && int.TryParse(valor, out int n) ? n : porDefecto;
                        // Zero or negative numbers, and numbers with no catalogue entry, are
                        // skipped without a warning.
                        if (numero > 0 && conMap.TryGetValue(("P", numero), out int idConcepto))
                            conceptosSistema.Add(idConcepto);
                    }
                }

                // The result later decides whether fixed concepts are added even when a registry
                // connection exists.
                conceptosFijos = await ImportFitDatos.ConceptosFijosActivosAsync(ecp, T.Db, idPeriodo);
                // Concepts P11 and P5 are added whenever they exist in the catalogue, regardless
                // of configuration.
                foreach (int numero in new[] { 11, 5 })
                {
                    if (conMap.TryGetValue(("P", numero), out int idConcepto))
                        conceptosSistema.Add(idConcepto);
                }
            }

            // Movements are grouped by type and number, e.g. three P40 movements totalling 1500
            // give "P40 (3 mov., 1,500.00)" with N2 formatting.
            var sinConcepto = movs
                .Where(m => !conMap.ContainsKey((m.tipo.ToString(), m.numero)))
                .GroupBy(m => $"{m.tipo}{m.numero}")
                .Select(g => $"{g.Key} ({g.Count()} mov., {g.Sum(x => x.importe):N2})")
                .ToList();
            if (sinConcepto.Count > 0)
                return BadRequest(new { mensaje = $"Conceptos del cierre FIT que no existen en {T.Db}: {string.Join(", ", sinConcepto)}. Dalos de alta antes de importar." });

            // These are declared outside the transaction so their values survive the commit and
            // reach the response.
            int incidencias = 0;
            int bonos = 0;
            var avisosIncapacidad = new List<string>();
            var avisosMovimientos = new List<string>();
            var tarjetasIncapacidad = new List<(int, int, bool)>();

            // Nothing written in this block persists unless Commit runs; an exception before it
            // leaves the transaction uncommitted when the using disposes it.
            using (var tx = (SqlTransaction)await cn.BeginTransactionAsync())
            {
                if (!await ImportFitDatos.PeriodoAbiertoAsync(cn, tx, idPeriodo))
                {
                    tx.Rollback();
                    return BadRequest(new { mensaje = "El periodo de pago de destino ya no está abierto." });
                }
                if (await ImportFitDatos.TieneTarjetasAsync(cn, idPeriodo, tx))
                {
                    tx.Rollback();
                    return BadRequest(new { mensaje = "Ya hay tarjetas en el periodo de destino." });
                }

                // Both calls run before any insert and inside the transaction, so a later failure
                // undoes them as well.
                await ImportFitDatos.BorrarImportacionAsync(cn, idPeriodo, tx);
                await ImportFitDatos.PrepararEmpleadosAsync(cn, tx, idPeriodo, ids);

                // A null registry connection means every employee is treated as having no registry
                // entry.
                string? cnRegistro = await EnvioCpqRegistroDatos.ConexionRegistroAsync(cn, tx,
                    HttpContext.RequestServices.GetRequiredService<IPersonalContext>().ConnectionString);
                var conRegistro = cnRegistro == null
                    ? new HashSet<int>()
                    : await EnvioCpqRegistroDatos.EmpleadosConRegistroAsync(cn, tx, cnRegistro, idPeriodo, ids);
                var sinRegistro = ids.Where(id => !conRegistro.Contains(id)).ToList();

                // Only registry rows of table 'M' are applied to the period.
                if (conRegistro.Count > 0)
                {
                    var filas = await EnvioCpqRegistroDatos.LeerFilasAsync(cn, tx, cnRegistro!, idPeriodo, conRegistro.ToList());
                    foreach (var fila in filas.Where(x => x.Tabla == 'M'))
                        await EnvioCpqRegistroDatos.AplicarFilaAsync(cn, tx, cnRegistro!, idPeriodo, fila);
                }

                // Fixed concepts go only to employees without registry, only when there are
                // concepts to add, and only without a registry connection or with fixed concepts
                // active.
                if (sinRegistro.Count > 0 && conceptosSistema.Count > 0 && (cnRegistro == null || conceptosFijos))
                    await ImportFitDatos.AltaConceptosFijosAsync(cn, tx, idPeriodo, sinRegistro, conceptosSistema.ToList());

                // cubiertos holds (employee id, date) pairs already covered by disability cards;
                // existing period disabilities are added to it next, compared by day via Date.
                var (cubiertos, avisosTarjetas, tarjetas) = await TarjetasIncapacidadAsync(cn, tx, fi, empMap, idPeriodo);
                avisosIncapacidad = avisosTarjetas;
                tarjetasIncapacidad = tarjetas;

                foreach (var (codEmpleado, fecha) in await ImportFitDatos.IncapacidadesPeriodoAsync(cn, tx, idPeriodo, ids))
                    cubiertos.Add((codEmpleado, fecha.Date));

                var incapIds = (await ImportFitDatos.IncidenciasIncapacidadAsync(cn, tx)).ToHashSet();

                // An incident is skipped only when its type is a disability incident and that
                // employee is already covered that day; every other incident is inserted.
                foreach (var inc in incs.Where(i =>
                             !(incapIds.Contains(incMap[i.nombre]) && cubiertos.Contains((empMap[i.codigo], i.fecha.Date)))))
                {
                    await ImportFitDatos.InsertarIncidenciaAsync(cn, tx, idPeriodo, empMap[inc.codigo], incMap[inc.nombre], inc.fecha, inc.valor);
                    incidencias++;
                }

                var filasRegistro = new List<EnvioCpqRegistroDatos.Fila>();
                // The concept lookup cannot fail here because any movement without a concept
                // already caused an early return.
                foreach (var mov in movs.Where(m => empMap.ContainsKey(m.codigo)))
                {
                    int idConcepto = conMap[(mov.tipo.ToString(), mov.numero)];
                    var (idMovimiento, previo) = await ImportFitDatos.InsertarMovimientoAsync(
                        cn, tx, idPeriodo, empMap[mov.codigo], idConcepto, mov.importe);
                    filasRegistro.Add(new EnvioCpqRegistroDatos.Fila(empMap[mov.codigo], 'M', idMovimiento, idConcepto, null, mov.importe));
                    // A prior amount above half a cent triggers a warning, e.g. previo 100 and
                    // importe 50 report a total of 150.
                    if (previo > 0.005m)
                        avisosMovimientos.Add(
                            $"Empleado {mov.codigo}, concepto {mov.tipo}{mov.numero}: ya tenía {previo:N2}; se suma {mov.importe:N2} (total {previo + mov.importe:N2}).");
                    bonos++;
                }

                // The send record is written only when a registry connection exists, attributed to
                // the user or "sistema".
                if (cnRegistro != null)
                    await EnvioCpqRegistroDatos.RegistrarEnvioAsync(cn, tx, cnRegistro, idPeriodo, ids, filasRegistro,
                        User.Identity?.Name ?? "sistema");

                tx.Commit();
            }

            // Card registration runs after commit on a separate connection, so a failure here
            // reaches the outer catch with the payroll data already committed.
            if (tarjetasIncapacidad.Count > 0)
            {
                using var ecp = Ecp();
                foreach (var (idEmpleado, idTarjeta, conAviso) in tarjetasIncapacidad)
                    await ImportFitDatos.RegistrarTarjetaIncapacidadAsync(ecp, idEmpleado, idTarjeta, T.Db, conAviso);
            }

            // Each InsertRange at index 0 goes ahead of the previous one, so the final order is
            // the card count, merge warnings, movement warnings, disability warnings, then the
            // existing warnings.
            _avisosFormulas.InsertRange(0, avisosIncapacidad);
            _avisosFormulas.InsertRange(0, avisosMovimientos);
            _avisosFormulas.InsertRange(0, avisosCombinar);
            int tarjetasConAviso = tarjetasIncapacidad.Count(l => l.Item3);
            if (tarjetasConAviso > 0)
                _avisosFormulas.Insert(0, $"{tarjetasConAviso} tarjeta(s) de incapacidad requieren revisión.");

            object? calculo = null;
            string? avisoCalculo = null;
            // A locked period turns into a warning in the response; any other exception reaches
            // the outer catch and returns 500 although the import is committed.
            try
            {
                var (empleados, conIncidencias, sueldo, neto, _) = await CalcularAsync(cn, idPeriodo, true);
                calculo = new { empleados, conIncidencias, sueldo, neto };
            }
            catch (PeriodoNomina.PeriodoBloqueadoException ex)
            {
                avisoCalculo = ex.Message;
            }

            // The same summary text is used for the import log, the application log and the
            // response message.
            string resumen = $"{incidencias} incidencias y {bonos} movimientos de {ids.Count} empleados, periodo {fi.PeriodoNumero} en {T.Db}";

            using (var ecp = Ecp())
            {
                // When the log is not available the import is not recorded and no warning is
                // given.
                if (await ImportFitDatos.BitacoraDisponibleAsync(ecp, 30))
                    await ImportFitDatos.RegistrarImportacionAsync(ecp, fi.Id, User.Identity?.Name ?? "sistema", idPeriodo, resumen);
            }

            Log().LogInformation("Importación FIT del cierre {IdCierre}: {Resumen}", fi.Id, resumen);
            return Json(new
            {
                ok = true,
                mensaje = "Importación completada: " + resumen + ".",
                incidencias,
                bonos,
                empleados = ids.Count,
                idPeriodo,
                calculo,
                avisoCalculo,
                avisos = _avisosFormulas
            });
        }
        catch (Exception ex)
        {
            // Any failure returns a generic 500 message; the exception details go only to the log.
            Log().LogError(ex, "Error al importar el cierre FIT");
            return StatusCode(500, new { mensaje = "Error al importar el cierre FIT." });
        }
    }
}
