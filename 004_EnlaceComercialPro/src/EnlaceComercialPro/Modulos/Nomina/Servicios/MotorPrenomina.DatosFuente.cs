/*
 * Builds lookups of incapacity amounts, employee dates and employee identity, then appends one
 * source row for each absence record whose employee has no incapacity entry. The caller's list is
 * filled in place, and the three lookups are returned.
 */
#pragma warning disable CS8981
#pragma warning disable CS8618
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Data;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private async Task<(Dictionary<int, (decimal, decimal)> DatosIncapacidad, Dictionary<int, (DateTime?, DateTime?)> FechasEmpleado, Dictionary<int, (string, string, string)> Empleados)> CargarDatosFuenteAsync(int anio, int periodo, DateTime fechaInicio, DateTime fechaCorte, List<(string ClaveEmpleado, string ClaveConceptoFuente, string Valor)> datosFuente)
    {
        // ToDictionary throws if a query returns the same EmpleadoId twice.
        var datosIncapacidad = (await ObtenerIncapacidadesAsync(anio, periodo, fechaInicio, fechaCorte)).ToDictionary(r => (int)r.EmpleadoId, r => ((decimal)r.AvisoIncapacidad, (decimal)r.FolioIncapacidad)); // Incapacidad Empleado
        var fechasEmpleado = (await ConsultarAsync(ConsultaPrenomina.FechasEmpleado)).ToDictionary(r => (int)r.EmpleadoId, r => ((DateTime?)r.FechaIngreso, (DateTime?)r.FechaBaja));
        // Null names and RegIMSS become empty strings, so every stored value is trimmed text.
        var empleados = (await ConsultarAsync(ConsultaPrenomina.Empleados)).ToDictionary(r => (int)r.EmpleadoId, r => (((string)r.Clave).Trim(), ((string?)r.NombreEmpleado ?? "").Trim(), ((string?)r.RegIMSS ?? "").Trim())); // Obtener empleados
        var incidenciasAus = await ConsultarPeriodoAsync(periodo, ConsultaPrenomina.Ausencias);
        foreach (var idEmpleado in incidenciasAus)
        {
            var empId = (int)idEmpleado.EmpleadoId;
            // Employees missing from the lookup are skipped. An employee with several absence rows
            // gets one appended row per absence.
            if (!datosIncapacidad.ContainsKey(empId) && empleados.TryGetValue(empId, out var empleado))
                datosFuente.Add((empleado.Item1, empleado.Item2, $"[{empleado.Item3}]"));
        }
        return (datosIncapacidad, fechasEmpleado, empleados);
    }
}
