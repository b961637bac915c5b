/*
 * Loads a payroll period into the ContextoPeriodo fields after rejecting any period whose payroll
 * type key is not 7. It then derives the month, the weekly working/rest-day split and the previous
 * period's id, returning false only when the period record is missing.
 */
using EnlaceComercialPro.Modulos.Nomina.Servicios;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public sealed partial class MotorPrenomina
{
    private sealed partial class ContextoPeriodo
    {
        internal async Task<bool> CargarPeriodoAsync()
        {
            var clave = await PeriodoNomina.ObtenerClaveTipoNominaAsync(connection, idPeriodoNomina);

            // A null key becomes 0 through GetValueOrDefault, so a missing key also throws.
            if (clave.GetValueOrDefault() != 7)
            {
                throw new PeriodoNomina.PeriodoBloqueadoException(
                    "La clave de nomina (7) no existe en el anio actual (" + (clave?.ToString() ?? "sin dato") + "). " +
                    "Verifica que el catalogo de tipos de nomina tenga la clave correcta para el anio en curso.");
            }

            await PeriodoNomina.ListarPorAnioAsync(connection, idPeriodoNomina, null);

            await motor.acceso.EnsureAsync(connection);

            dynamic periodo = await PeriodoNomina.ConsultarAsync(connection, idPeriodoNomina);
            if (periodo == null)
            {
                return false;
            }

            idTipoNomina = (int)periodo.IdTipoNomina;
            numeroPeriodo = (int)periodo.NumeroPeriodo;
            anio = (int)periodo.Anio;
            fechaInicio = ((DateTime)periodo.FechaInicio).Date;
            fechaFin = ((DateTime)periodo.FechaFin).Date;

            // An out-of-range month such as 0 or 13 falls back to the end date's month.
            mes = periodo.Mes != null && (int)periodo.Mes is >= 1 and <= 12
                ? (int)periodo.Mes
                : fechaFin.Month;

            var configuracion = await ObtenerConfiguracionDiasLaborablesAsync(connection, idPeriodoNomina);

            diasLaborables = configuracion.Item1;
            diasDescanso = configuracion.Item2;
            diasDescansoSemana = new HashSet<int>();
            // For example, "6, 7" yields {6, 7}. Entries that are not numbers, or fall outside
            // 1–7, are dropped, and duplicates collapse into one.
            foreach (var parte in (configuracion.Item3 ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
            {
                if (int.TryParse(parte, out var dia) && dia >= 1 && dia <= 7)
                {
                    diasDescansoSemana.Add(dia);
                }
            }

            // If the setup is inconsistent, a fixed five-day week with rest days 6 and 7 replaces
            // it. For example, 5 working days and 3 rest days sum to 8, and two listed rest days
            // against a count of 3 do not match.
            if (diasLaborables <= 0 || diasLaborables + diasDescanso != 7 || diasDescansoSemana.Count != (int)diasDescanso)
            {
                diasLaborables = 5;
                diasDescanso = 2;
                diasDescansoSemana = new HashSet<int> { 6, 7 };
            }

            // For period 1 this asks for period 0, and a missing period leaves idPeriodoAnterior
            // at 0.
            var periodoAnterior = await PeriodoNomina.ObtenerIdPeriodoAsync(connection, idTipoNomina, anio, numeroPeriodo - 1);
            idPeriodoAnterior = periodoAnterior.GetValueOrDefault();
            return true;
        }
    }
}
