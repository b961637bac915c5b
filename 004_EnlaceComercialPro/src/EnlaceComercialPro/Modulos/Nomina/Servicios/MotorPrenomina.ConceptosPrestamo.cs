/*
 * Computes one pay period's loan-type concept amounts per employee inside the caller's
 * transaction. It loads numeric settings, concept formulas, concept names, optional concepts and
 * the captured detail rows, then groups the captured amounts by employee. For each positive loan
 * concept, it evaluates four formulas against that employee's salary, minimum wage, reference unit
 * and days. Where evaluation is incomplete, it stores the captured amount or logs the reason, and
 * finally bulk-inserts all result rows.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Modulos.Nomina.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios
{
    public sealed partial class MotorPrenomina
    {
        public async Task CalcularConceptosPeriodoAsync(SqlConnection db, SqlTransaction tx, int idPeriodo,
            Dictionary<int, (decimal bruto, decimal sueldo)> baseE, Dictionary<int, decimal> smgEmp,
            decimal smgDefault, decimal uma, decimal dias)
        {
            // Settings keys match case-insensitively, and only values that parse as
            // invariant-culture numbers are kept; if loading throws, formulas run with whatever
            // entries were parsed before the failure.
            var umaDict = new Dictionary<string, decimal>(StringComparer.OrdinalIgnoreCase);
            try
            {
                var conf = await ObtenerConfiguracionNominaAsync(db, tx);
                foreach (var kv in conf)
                    if (decimal.TryParse(kv.Item2, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out var valor))
                        umaDict[kv.Item1] = valor;
            }
            catch { }

            // One rule per concept id; a later row with the same id replaces an earlier one.
            var reglas = new Dictionary<int, (string fijo, string pct, string prestamo, string pctPrestamo)>();
            foreach (dynamic r in await ObtenerReglasConceptosAsync(db, tx))
                reglas[(int)r.IdTipoConcepto] = (((string)r.FormulaFija).Trim(), ((string)r.FormulaPorcentaje).Trim(), ((string)r.FormulaPrestamo).Trim(), ((string)r.PorcentajePrestamo).Trim());

            var nombrePorKey = (await ObtenerTiposConcepto(db, tx)).ToDictionary(x => x.Item1, x => x.Item2);

            var bonifPorEmp = new Dictionary<int, Dictionary<int, decimal>>();
            var prestamoPorEmp = new Dictionary<int, List<int>>();
            // Employee and concept pairs whose captured row is flagged as automatically
            // calculated; only these fall back to the captured amount when evaluation is
            // incomplete.
            var sobreLiquidoP = new HashSet<(int, int)>();
            var conceptosOpcionales = new HashSet<int>(await ObtenerConceptosOpcionalesAsync(db, tx));

            foreach (dynamic d in await ObtenerDetallesPeriodoAsync(db, tx, idPeriodo))
            {
                var emp = (int)d.IdEmpleado;
                var tipoConcepto = (int)d.IdTipoConcepto;
                var monto = (decimal)d.MontoCalculado;

                if (Convert.ToInt32(d.EsCalculadoAutomaticamente) == 1)
                    sobreLiquidoP.Add((emp, tipoConcepto));

                // Every detail row's amount is kept, including non-loan concepts, so that formulas
                // can see all of the employee's captured amounts.
                if (!bonifPorEmp.TryGetValue(emp, out var m1)) { m1 = new Dictionary<int, decimal>(); bonifPorEmp[emp] = m1; }
                m1[tipoConcepto] = monto;

                // Only concepts of type "P" with an amount above zero are evaluated; a zero or
                // negative loan row is never recalculated.
                if ((string)d.Tipo == "P" && monto > decimal.Zero)
                {
                    if (!prestamoPorEmp.TryGetValue(emp, out var l7)) { l7 = new List<int>(); prestamoPorEmp[emp] = l7; }
                    l7.Add(tipoConcepto);
                }
            }

            var rows = new List<object>();
            foreach (var (emp, prestamos) in prestamoPorEmp)
            {
                var sueldo = baseE.TryGetValue(emp, out var baseSb) ? baseSb.sueldo : decimal.Zero;
                var bruto = baseE.TryGetValue(emp, out var baseIn) ? baseIn.bruto : decimal.Zero;
                // A null per-employee minimum-wage map, or a missing employee, falls back to the
                // default value.
                var smg = (smgEmp != null && smgEmp.TryGetValue(emp, out var smgVal)) ? smgVal : smgDefault;
                // This lookup cannot miss, because every employee in the loan map was also added
                // here.
                var montosPorId = bonifPorEmp[emp];

                foreach (var idConcepto in prestamos)
                {
                    if (!reglas.TryGetValue(idConcepto, out var r)) continue;
                    // A fresh set of variables is built per concept, so results written for one
                    // concept do not carry over to the next.
                    var ev = new EvalVars { Uma = uma, SueldoBase = sueldo, DiasPorPagar = dias, SueldoBruto = bruto, Smg = smg, UmaDict = umaDict };
                    foreach (var (id, montoId) in montosPorId)
                    {
                        // Each captured amount goes in slot 5. Slots 1 to 4 receive the four
                        // evaluated results in order, each written before the next formula runs.
                        var montos = new decimal[7];
                        montos[5] = montoId;
                        ev.MontosPorIdConcepto[id] = montos;
                    }
                    if (!ev.MontosPorIdConcepto.TryGetValue(idConcepto, out var valores)) continue;

                    var nombre = nombrePorKey.GetValueOrDefault(idConcepto, $"Concepto {idConcepto}");
                    decimal eFijo, ePct, ePrestamo, ePctPrest;
                    try
                    {
                        // Each result is rounded to two decimals, so 123.456 becomes 123.46. If
                        // any one of the four formulas throws, the whole concept is logged and
                        // skipped.
                        eFijo = decimal.Round(EvaluarFormulaSegura(r.fijo, ev), 2);
                        valores[1] = eFijo;
                        ePct = decimal.Round(EvaluarFormulaSegura(r.pct, ev), 2);
                        valores[2] = ePct;
                        ePrestamo = decimal.Round(EvaluarFormulaSegura(r.prestamo, ev), 2);
                        valores[3] = ePrestamo;
                        ePctPrest = decimal.Round(EvaluarFormulaSegura(r.pctPrestamo, ev), 2);
                        valores[4] = ePctPrest;
                    }
                    catch (Exception ex)
                    {
                        Bitacora(nombre, $"Error al evaluar prestamo: {ex.Message}");
                        continue;
                    }

                    if (ev.Incompleta)
                    {
                        // Optional concepts that cannot be fully evaluated are dropped with no row
                        // and no log entry.
                        if (!conceptosOpcionales.Contains(idConcepto))
                        {
                            if (sobreLiquidoP.Contains((emp, idConcepto)))
                            {
                                var capturado = montosPorId[idConcepto];
                                // The fallback stores the captured amount twice. For example, a
                                // captured amount of 500 gives 500, 0, 500, 0.
                                rows.Add(new { p = idPeriodo, e = emp, c = idConcepto, i1 = capturado, i2 = decimal.Zero, i3 = capturado, i4 = decimal.Zero });
                            }
                            else
                            {
                                Bitacora(nombre, ev.MotivoIncompleta);
                            }
                        }
                    }
                    else
                    {
                        rows.Add(new { p = idPeriodo, e = emp, c = idConcepto, i1 = eFijo, i2 = ePct, i3 = ePrestamo, i4 = ePctPrest });
                    }
                }
            }

            // The insert runs only when at least one row was produced, in the same transaction as
            // the reads.
            if (rows.Count > 0)
                await BulkInsertDetallesAsync(db, tx, rows);
        }
    }
}
