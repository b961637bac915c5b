/*
 * Recalculates one payroll period inside a single SQL transaction; every helper call receives the
 * same transaction, so all writes commit together or none do. It checks that the period is still
 * open, deletes earlier detail rows, and then folds the period's movement rows into per-employee
 * totals: gross and taxable earnings, and deductions. The shared dictionaries reset here start
 * empty before ProcesarEmpleadoAsync runs for each employee in _salariosEmpleado, and the later
 * loops read them. After that it checks concept mapping, stores adjustments, computes
 * contributions, writes the employer IMSS rows and the summaries, runs the final step and commits.
 */
using System.Data;
using System.Data.Common;
using System.Globalization;
using Microsoft.Data.SqlClient;
using QuareNo.Motor;
using QuareNo.Motor.Fiscal;

namespace SynoBex.Modulos.Nomina.Servicios
{
    public sealed partial class MotorPrenomina
    {
        private sealed partial class CorridaPrenomina
        {
            /// <summary>
            /// The counts, totals and error details are the instance fields as they stand at
            /// commit; this method only returns them.
            /// </summary>
            public async Task<(int procesados, int errores, decimal totalPercepciones, decimal totalDeducciones, List<(string matricula, string nombre, string error)> errDetalles)>
                ProcesarAsync()
            {
                // The connection is cast to DbConnection to reach BeginTransactionAsync; if an
                // exception escapes, disposing the uncommitted transaction rolls it back.
                using var tx = (SqlTransaction)await ((DbConnection)_conn).BeginTransactionAsync();

                // ── Guard de recálculo: el período debe seguir editable
                if (!await NominaDbExecutor.PeriodoEditableAsync(_conn, tx, _idNominaPeriodo))
                {
                    // Rolling back before the throw leaves the period untouched for the caller.
                    tx.Rollback();
                    throw new PeriodoNomina.PeriodoBloqueadoException("El período está cerrado. No se puede recalcular.");
                }

                // A second closed check, through PeriodoCerradoAsync, with the same message;
                // either check alone stops the run.
                if (await NominaDbExecutor.PeriodoCerradoAsync(_conn, _idNominaPeriodo, tx))
                {
                    tx.Rollback();
                    throw new PeriodoNomina.PeriodoBloqueadoException("El período está cerrado. No se puede recalcular.");
                }

                // Step 9 runs inside the transaction before any detail rows are deleted.
                await NominaDbExecutor.EjecutarPasoAsync(_conn, tx, _idNominaPeriodo, 9);

                // ── Cargar percepciones y deducciones del catálogo
                var percs = new List<int>(_percMap.Keys);
                // Copied to a list so Count can be tested and the same set passed to the delete.
                var deds  = _dedCorridas.ToList();

                // ── Borrar detalles del período actual
                if (percs.Count > 0 && _tiposDetalle.TryGetValue(("Percepciones", 16), out var idTipoPerc))
                {
                    // The delete is skipped when there are no catalog keys or no matching detail
                    // type id, and existing rows then stay.
                    await NominaDbExecutor.BorrarDetalleAsync(_conn, tx, _idNominaPeriodo, idTipoPerc, percs);
                }

                if (deds.Count > 0 && _tiposDetalle.TryGetValue(("Deducciones", 14), out var idTipoDed))
                {
                    await NominaDbExecutor.BorrarDetalleAsync(_conn, tx, _idNominaPeriodo, idTipoDed, deds);
                }

                // ── Acumuladores por empleado
                _percepcionesEmpleado = new Dictionary<int, (decimal, decimal)>();
                // New dictionaries on every run, so a repeat call does not add onto the previous
                // totals.
                _deduccionesEmpleado  = new Dictionary<int, decimal>();

                // The default of one gives minimum-wage earners a full overtime exemption; it is
                // kept if the read throws or its text does not parse.
                decimal modoExencion = decimal.One;
                try
                {
                    var valor = await NominaDbExecutor.LeerModoExencionAsync(_conn, tx);
                    if (decimal.TryParse(valor, NumberStyles.Any, CultureInfo.InvariantCulture, out var leido))
                    {
                        modoExencion = leido;
                    }
                }
                catch
                {
                    // Se conserva el modo por omisión
                }

                // Tope exento de horas extra: 5 UMA por semana
                decimal topeExento = 5m * _uma * Math.Max(decimal.One, Math.Round(decimal.One, 0));

                // Each row is dynamic, so the casts below throw on a null or differently typed
                // column, which aborts the run and rolls it back.
                foreach (dynamic fila in await NominaDbExecutor.LeerMovimientosAsync(_conn, tx, _idNominaPeriodo))
                {
                    int     eId   = (int)fila.IDNOMEMPLEADO;
                    // Trimmed so that padded type text still matches the comparisons below.
                    string  tipo  = ((string)fila.te_tit_max).Trim();
                    int     clave = (int)fila.cl_tipPercep;
                    decimal monto = (decimal)fila.MONTO;
                    string  sat   = (string)fila.sat_clave;

                    bool esPercepcion = string.Equals(tipo, "Percepciones", StringComparison.OrdinalIgnoreCase);
                    bool esHoraExtra  = esPercepcion && monto > decimal.Zero;
                    if (esHoraExtra)
                    {
                        // Overtime is a positive percepción whose SAT key matches either constant
                        // or whose clave is 11; negative amounts fall through to the plain
                        // percepción branch.
                        esHoraExtra = string.Equals(sat, SatHorasExtra, StringComparison.OrdinalIgnoreCase)
                                   || string.Equals(sat, SatHorasExtraAlterna, StringComparison.OrdinalIgnoreCase)
                                   || clave == 11;
                    }

                    if (esHoraExtra)
                    {
                        // An employee without a salary entry gets zero, which fails the
                        // greater-than-zero test and lands in the half-exempt rule.
                        decimal salarioDiario = _salariosEmpleado.TryGetValue(eId, out var salario) ? salario.Item1 : decimal.Zero;
                        // The per-employee minimum wins over the general _salarioMinimo. The extra
                        // 0.005 lets a salary that differs from the minimum only by rounding count
                        // as minimum wage.
                        decimal salarioMinimo = _salarioMinimoPorEmpleado.TryGetValue(eId, out var minimo) ? minimo : _salarioMinimo;

                        // Salario mínimo: exento completo; resto: 50 % con tope
                        decimal exento = salarioDiario > decimal.Zero && salarioDiario <= salarioMinimo + 0.005m
                            ? (modoExencion == decimal.One ? monto : Math.Min(monto, topeExento))
                            : Math.Min(monto / 2m, topeExento);

                        // Example with topeExento 400: a 1000 payment above minimum wage gives
                        // min(500, 400) = 400 exempt and 600 taxable. At minimum wage in mode one
                        // all 1000 is exempt; in any other mode 400 is exempt.
                        var previo = _percepcionesEmpleado.GetValueOrDefault(eId);
                        // Item1 accumulates gross and Item2 taxable; the taxable part is rounded
                        // to 10 decimals.
                        _percepcionesEmpleado[eId] = (previo.Item1 + monto, previo.Item2 + Math.Round(monto - exento, 10));
                    }
                    else if (esPercepcion)
                    {
                        var previo = _percepcionesEmpleado.GetValueOrDefault(eId);
                        // A regular percepción is fully taxable unless its clave equals
                        // ClavePercepcionExenta.
                        _percepcionesEmpleado[eId] = (previo.Item1 + monto, previo.Item2 + (clave == ClavePercepcionExenta ? decimal.Zero : monto));
                    }
                    else if (string.Equals(tipo, "Deducciones", StringComparison.OrdinalIgnoreCase))
                    {
                        // Deductions are only summed; rows of any other type are ignored.
                        _deduccionesEmpleado[eId] = _deduccionesEmpleado.GetValueOrDefault(eId) + monto;
                    }
                }

                _conceptosSinMapeo  = new Dictionary<(string, int), (int, decimal)>();
                _imssPorEmpleado    = new Dictionary<int, (ImssResult, decimal)>();
                _resumenPorEmpleado = new Dictionary<int, (decimal, decimal, decimal, decimal, decimal, decimal)>();

                foreach (var kv in _salariosEmpleado)
                {
                    var (salarioDiario, salarioIntegrado) = kv.Value;
                    // Only employees with a salary entry are processed, so movements of other
                    // employees are accumulated above but never used here.
                    await ProcesarEmpleadoAsync(tx, kv.Key, salarioDiario, salarioIntegrado);
                }

                if (_conceptosSinMapeo.Count > 0)
                {
                    // If any of these required concepts is unmapped, the whole recalculation
                    // aborts; other unmapped concepts only produce warnings.
                    var centrales = new HashSet<(string, int)>
                    {
                        ("Percepciones", 1),
                        ("Percepciones", 3),
                        ("Deducciones", _claveDeduccionPrincipal),
                        ("OtrosPagos", 0)
                    };

                    var faltantes = _conceptosSinMapeo.Where(kv => centrales.Contains(kv.Key)).ToList();
                    if (faltantes.Count > 0)
                    {
                        tx.Rollback();
                        throw new PeriodoNomina.PeriodoBloqueadoException(
                            "Conceptos obligatorios sin mapeo: " + string.Join(", ", faltantes.Select(DescribirConcepto)) + ". Configure el catálogo antes de recalcular.");
                    }

                    foreach (var kv in _conceptosSinMapeo)
                    {
                        // Warnings stop at MaxAdvertencias, and further unmapped concepts are
                        // dropped without notice.
                        if (_motor.Advertencias.Count < MaxAdvertencias)
                        {
                            _motor.Advertencias.Add("Concepto sin mapeo: " + DescribirConcepto(kv) + " (omitido)");
                        }
                    }
                }

                if (_ajustesPendientes.Count > 0)
                {
                    await NominaDbExecutor.GuardarAjustesAsync(_conn, tx, _idNominaPeriodo, _ajustesPendientes);
                }

                // Contributions are computed after every employee has been processed, from the
                // same salary and minimum-wage data.
                await _motor.CalcularCuotasAsync(_conn, tx, _idNominaPeriodo, _uma, 7m, _salariosEmpleado, _salarioMinimoPorEmpleado, _salarioMinimo);

                await NominaDbExecutor.EjecutarPasoAsync(_conn, tx, _idNominaPeriodo, 10);
                // Steps 10 and 11 run in this order, after contributions and before the IMSS rows
                // are written.
                await NominaDbExecutor.EjecutarPasoAsync(_conn, tx, _idNominaPeriodo, 11);

                // ── Cuotas patronales IMSS por empleado
                var wsRows = new List<object>();
                foreach (var (eId, datos) in _imssPorEmpleado)
                {
                    var imss = datos.Item1;
                    // For employees listed as absorbing the worker share, that share is added to
                    // the employer amount. For example, 100 employer plus 40 worker gives 140.
                    bool absorbeObrera = _empleadosCuotaAbsorbida.Contains(eId);

                    decimal invalidez  = imss.O5_InvVidaPat  + (absorbeObrera ? imss.D5_InvVidaObr  : decimal.Zero);
                    decimal cesantia   = imss.O6_CesantiaPat + (absorbeObrera ? imss.D6_CesantiaObr : decimal.Zero);
                    decimal enfermedad = imss.O7_EnfMatPat   + (absorbeObrera ? imss.D11_EnfMatObr  : decimal.Zero);

                    AgregarFilaImss(wsRows, eId, 5, invalidez);
                    AgregarFilaImss(wsRows, eId, 6, cesantia);
                    AgregarFilaImss(wsRows, eId, 7, enfermedad);
                    // The subtotal is the sum of the three adjusted amounts, so it always matches
                    // the rows for concepts 5, 6 and 7.
                    AgregarFilaImss(wsRows, eId, ConceptoImssSubtotal, invalidez + cesantia + enfermedad);
                    AgregarFilaImss(wsRows, eId, ConceptoRetiro, imss.O89_Retiro);
                    AgregarFilaImss(wsRows, eId, ConceptoRiesgo, imss.O93_Riesgo);
                    AgregarFilaImss(wsRows, eId, ConceptoInfonavit, imss.O97_Infonavit);
                    AgregarFilaImss(wsRows, eId, ConceptoGuarderia, imss.O98_Guarderia);
                }

                if (wsRows.Count > 0)
                {
                    // All rows go in one insert, and the insert is skipped when no employee has
                    // IMSS data.
                    await NominaDbExecutor.InsertarImssAsync(_conn, tx, wsRows);
                }

                // The engine's summary is saved before the per-employee summary rows are inserted.
                await _motor.GuardarResumenAsync(_conn, tx, _idNominaPeriodo, _periodoFin, _periodoInicio);

                var filasResumen = _resumenPorEmpleado.Select(CrearFilaResumen).ToList();
                if (filasResumen.Count > 0)
                {
                    await NominaDbExecutor.InsertarResumenAsync(_conn, tx, filasResumen);
                }

                // Step 12 is the last database action before commit.
                await NominaDbExecutor.EjecutarPasoAsync(_conn, tx, _idNominaPeriodo, 12);

                // Nothing written since the transaction began is committed until this point.
                tx.Commit();
                return (_procesados, _errores, _totalPercepciones, _totalDeducciones, _errDetalles);
            }
        }
    }
}
