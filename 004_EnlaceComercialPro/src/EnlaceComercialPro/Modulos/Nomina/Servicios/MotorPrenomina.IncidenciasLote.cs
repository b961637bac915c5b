/*
 * Fills the batch context's per-employee lookups in a fixed order: daily salaries first, then
 * absence dates clipped to the period, then a pass over incident rows, then a final sweep for
 * absence days no incident covered. Absence dates must be loaded before incidents, because an
 * incident that lands on an absence date is counted as an absence whatever its type. Every
 * collection is recreated on each call, so nothing carries over from an earlier load.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using QuareNo.Motor.Fiscal;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private sealed partial class ContextoLote
    {
        /// <summary>
        /// Carga salarios, ausencias e incidencias del lote y acumula por empleado las faltas,
        /// horas extra, importes y días de asistencia dentro del período.
        /// </summary>
        private async Task CargarIncidenciasAsync()
        {
            // Tuple slots: Item1 permissions, Item2 worked rest days, Item3 worked holidays, Item4
            // overtime, Item5 absences.
            acumuladosPorEmpleado = new Dictionary<int, (decimal, decimal, decimal, decimal, decimal)>();
            diasAsistencia = new Dictionary<int, HashSet<DateTime>>();
            diasAsistenciaMarcados = new Dictionary<int, HashSet<DateTime>>();
            importesPorEmpleado = new Dictionary<int, decimal>();
            horasExtraPorEmpleado = new Dictionary<int, List<IncidenciaHoraExtra>>();
            salariosPorEmpleado = new Dictionary<int, decimal>();

            // If the query returns two rows for one employee, the last row overwrites the salary.
            foreach (dynamic fila in await ConsultarSalariosAsync(conexion, filtro))
                salariosPorEmpleado[(int)fila.IDEmpleado] = (decimal)fila.Salario;

            // Días de ausencia (y los que son con goce) que caen dentro del período.
            diasAusencia = new Dictionary<int, HashSet<DateTime>>();
            diasAusenciaConGoce = new Dictionary<int, HashSet<DateTime>>();
            foreach (dynamic fila in await ConsultarAusenciasAsync(conexion, fechaInicio, fechaFin))
            {
                int idEmpleado = (int)fila.IDEmpleado;
                DateTime desde = ((DateTime)fila.FechaInicio).Date;
                // The day count is converted to decimal and then cast to int, which truncates, so
                // 2.5 days expands to 2 dates.
                int dias = (int)Convert.ToDecimal(fila.Dias);
                bool conGoce = Convert.ToInt32(fila.ConGoce) == 1;
                // The set is created even when none of the days falls inside the period; an empty
                // set adds nothing in the final sweep.
                if (!diasAusencia.TryGetValue(idEmpleado, out var fechas))
                {
                    fechas = new HashSet<DateTime>();
                    diasAusencia[idEmpleado] = fechas;
                }
                for (int n = 0; n < dias; n++)
                {
                    DateTime dia = desde.AddDays(n);
                    // Days outside the period are dropped: an absence starting two days before
                    // fechaInicio with Dias = 3 keeps only the third day, fechaInicio itself.
                    if (dia >= fechaInicio && dia <= fechaFin)
                    {
                        // Because this is a set, overlapping absence rows for the same employee
                        // count each date once.
                        fechas.Add(dia);
                        if (conGoce)
                        {
                            if (!diasAusenciaConGoce.TryGetValue(idEmpleado, out var fechasConGoce))
                            {
                                fechasConGoce = new HashSet<DateTime>();
                                diasAusenciaConGoce[idEmpleado] = fechasConGoce;
                            }
                            fechasConGoce.Add(dia);
                        }
                    }
                }
            }

            // Absence dates already accounted for by an incident, so the final sweep does not
            // count them again.
            var faltasContadas = new Dictionary<int, HashSet<DateTime>>();
            foreach (dynamic fila in await ConsultarIncidenciasAsync(conexion, filtro))
            {
                if (incluirAsistencia)
                {
                    int idAsistencia = (int)fila.IDEmpleado;
                    string tipoAsistencia = ((string)(fila.Tipo ?? "")).Trim().ToUpperInvariant();
                    string conceptoAsistencia = ((string)(fila.Concepto ?? "")).Trim().ToUpperInvariant();
                    string clase = ((string)fila.Clase).Trim().ToUpperInvariant();
                    // Only unjustified rows that are neither absences nor overtime feed the
                    // attendance data.
                    if (Convert.ToInt32(fila.Justificada) == 0 && tipoAsistencia != TipoFalta && !conceptoAsistencia.StartsWith(PrefijoHorasExtra))
                    {
                        if (clase == ClaseImporte)
                        {
                            // Amounts are summed as absolute values, so rows of -150 and 100 give
                            // 250.
                            importesPorEmpleado[idAsistencia] = importesPorEmpleado.GetValueOrDefault(idAsistencia) + Math.Abs((decimal)fila.Cantidad);
                        }
                        else if (fila.Fecha != null)
                        {
                            AgregarFecha(diasAsistencia, idAsistencia, ((DateTime)fila.Fecha).Date);
                            // Marked rows go into both sets, so the marked set is always a subset
                            // of the plain attendance set.
                            if (Convert.ToInt32(fila.Marcada) == 1)
                                AgregarFecha(diasAsistenciaMarcados, idAsistencia, ((DateTime)fila.Fecha).Date);
                        }
                    }
                }

                // The totals below are computed for every row, whether or not attendance is
                // included.
                int id = (int)fila.IDEmpleado;
                decimal cantidad = (decimal)fila.Cantidad;
                string tipo = ((string)(fila.Tipo ?? "")).Trim().ToUpperInvariant();
                string clave = ((string)(fila.Concepto ?? "")).Trim().ToUpperInvariant();
                // A new employee starts from an all-zero tuple. The tuple is a copy, so it has to
                // be written back after the branches.
                var acumulado = acumuladosPorEmpleado.GetValueOrDefault(id);
                DateTime? fecha = fila.Fecha == null ? null : ((DateTime)fila.Fecha).Date;

                // This branch comes first: on an absence date, the quantity counts as an absence
                // even for overtime or permission rows.
                if (fecha.HasValue && diasAusencia.TryGetValue(id, out var ausencias) && ausencias.Contains(fecha.Value))
                {
                    acumulado.Item5 += cantidad;
                    if (!faltasContadas.TryGetValue(id, out var contadas))
                    {
                        contadas = new HashSet<DateTime>();
                        faltasContadas[id] = contadas;
                    }
                    contadas.Add(fecha.Value);
                }
                else if (tipo == TipoFalta)
                {
                    acumulado.Item5 += cantidad;
                    if (fecha.HasValue)
                    {
                        // The date joins the employee's absence set, so a later incident on the
                        // same date takes the first branch.
                        if (!diasAusencia.TryGetValue(id, out var fechasFalta))
                        {
                            fechasFalta = new HashSet<DateTime>();
                            diasAusencia[id] = fechasFalta;
                        }
                        fechasFalta.Add(fecha.Value);
                        if (!faltasContadas.TryGetValue(id, out var contadasFalta))
                        {
                            contadasFalta = new HashSet<DateTime>();
                            faltasContadas[id] = contadasFalta;
                        }
                        contadasFalta.Add(fecha.Value);
                    }
                }
                else if (clave == ConceptoDescansoTrabajado)
                {
                    acumulado.Item2 += cantidad;
                }
                else if (clave == ConceptoFestivoTrabajado)
                {
                    acumulado.Item3 += cantidad;
                }
                else if (clave.StartsWith(PrefijoHorasExtra))
                {
                    acumulado.Item4 += cantidad;
                    if (!horasExtraPorEmpleado.TryGetValue(id, out var horasExtra))
                    {
                        horasExtra = new List<IncidenciaHoraExtra>();
                        horasExtraPorEmpleado[id] = horasExtra;
                    }
                    // Overtime without a date is recorded on the first day of the period.
                    horasExtra.Add(new IncidenciaHoraExtra(fecha ?? fechaInicio, clave, cantidad));
                }
                else if (tipo == TipoPermiso)
                {
                    acumulado.Item1 += cantidad;
                }
                // Rows that match no branch still leave an entry, all zero for a new employee.
                acumuladosPorEmpleado[id] = acumulado;
            }

            // Los días de ausencia que ninguna incidencia cubrió cuentan como falta.
            foreach (var par in diasAusencia)
            {
                int idEmpleado = par.Key;
                faltasContadas.TryGetValue(idEmpleado, out var vistas);
                // Example: absence dates {3, 4, 5} with an incident on day 4 give 2 pending days,
                // and each adds one day to Item5.
                int pendientes = par.Value.Count(d => vistas == null || !vistas.Contains(d));
                if (pendientes > 0)
                {
                    var acumulado = acumuladosPorEmpleado.GetValueOrDefault(idEmpleado);
                    acumulado.Item5 += pendientes;
                    acumuladosPorEmpleado[idEmpleado] = acumulado;
                }
            }
        }
    }
}
