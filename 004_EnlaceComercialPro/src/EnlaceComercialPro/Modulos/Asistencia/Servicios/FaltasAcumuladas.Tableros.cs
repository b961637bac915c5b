/*
 * Members of FaltasAcumuladas that the live attendance boards (the controller's Tableros piece: tablero-mensual,
 * tablero-semanal) call, written from those calls: the month of a date, the accumulated absences of
 * a list of calculated days (through Evaluar), the month's absences joined with the history, the
 * level of each week's run, and the official absences of the semester (the days decided as unpaid
 * in AS_FaltantesDecision) with the attendance bonus they cost.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class FaltasAcumuladas
{
    /// <summary>Mes de la fecha: primer día, último día y el mes.</summary>
    public static (DateTime Down, DateTime Up, DateTime Mes) MesActual(DateTime f)
    {
        var ini = new DateTime(f.Year, f.Month, 1);
        return (ini, ini.AddMonths(1).AddDays(-1), ini);
    }

    /// <summary>Faltas acumuladas de los días calculados: total contado y nivel (null si no aplica).</summary>
    public sealed record ResultadoDias(int Total, string? Nivel);

    public static ResultadoDias Calcular(IEnumerable<AsistenciaCalculo.Dia> dias)
    {
        var lista = dias.ToList();
        if (lista.Count == 0) return new ResultadoDias(0, null);
        var r = Evaluar(lista.Where(d => d.Estado == "Falta" || d.IncBaja).Select(d => d.Fecha), lista.Max(d => d.Fecha));
        return new ResultadoDias(r?.Total ?? 0, r?.Nivel);
    }

    /// <summary>Faltas de un empleado desde el inicio del rango: las fechas y las del mes.</summary>
    public sealed class ResultadoHistorial
    {
        public List<DateTime> Fechas { get; init; } = [];
        public int Mes { get; set; }
    }

    /// <summary>Faltas de cada empleado en los días calculados desde <paramref name="desde"/>.</summary>
    public static Dictionary<int, ResultadoHistorial> CalcularARango(Dictionary<int, List<AsistenciaCalculo.Dia>> cal, DateTime desde)
        => cal.ToDictionary(kv => kv.Key, kv =>
        {
            var f = kv.Value.Where(d => d.Fecha >= desde.Date && (d.Estado == "Falta" || d.IncBaja)).Select(d => d.Fecha.Date).Distinct().OrderBy(d => d).ToList();
            return new ResultadoHistorial { Fechas = f, Mes = f.Count };
        });

    /// <summary>
    /// Las faltas del mes calculado unidas a las del historial leído hasta <paramref name="hasta"/>;
    /// Mes cuenta las del mes de <paramref name="hasta"/>.
    /// </summary>
    public static async Task<Dictionary<int, ResultadoHistorial>> ConHistorialAsync<T>(IEnumerable<T> emps,
        Dictionary<int, List<AsistenciaCalculo.Dia>> cal, Func<DateTime, Task<Dictionary<int, ResultadoHistorial>>> historial, DateTime hasta)
    {
        var hist = await historial(hasta);
        var mes = MesActual(hasta);
        var res = new Dictionary<int, ResultadoHistorial>();
        foreach (var e in emps)
        {
            int id = ((dynamic)e!).Id;
            var f = new List<DateTime>();
            if (hist.TryGetValue(id, out var h)) f.AddRange(h.Fechas);
            if (cal.TryGetValue(id, out var dias))
                f.AddRange(dias.Where(d => d.Fecha <= hasta && (d.Estado == "Falta" || d.IncBaja)).Select(d => d.Fecha.Date));
            f = f.Distinct().OrderBy(d => d).ToList();
            res[id] = new ResultadoHistorial { Fechas = f, Mes = f.Count(d => d >= mes.Down && d <= mes.Up) };
        }
        return res;
    }

    /// <summary>Nivel por corrimiento hasta el fin de la semana: 0-4 faltas ≈ 1, 5-9 ≈ 2 …</summary>
    public static int? NivelPeriodo(ResultadoHistorial r, DateTime inicioSemana)
        => r.Fechas.Count(d => d <= inicioSemana.AddDays(6)) / 5 + 1;

    /// <summary>Falta oficial: día decidido sin pago.</summary>
    public sealed class OficialRow
    {
        public int EmpleadoId { get; init; }
        public DateTime FechaInhabil { get; init; }
        /// <summary>Día con el que cuenta la falta.</summary>
        public Func<DateTime, DateTime> getCuenta => _ => FechaInhabil;
    }

    /// <summary>Inicio del semestre en curso: desde ahí cuentan las faltas oficiales.</summary>
    public static DateTime FechaOficialFJF => new(DateTime.Today.Year, DateTime.Today.Month <= 6 ? 1 : 7, 1);

    /// <summary>Faltas oficiales (decididas sin pago) del semestre hasta la fecha, sin pasar de hoy.</summary>
    public static async Task<List<OficialRow>> OficialesHastaAsync(IDbConnection db, DateTime hasta)
    {
        var h = hasta.Date > DateTime.Today ? DateTime.Today : hasta.Date;
        var d = new DateTime(h.Year, h.Month <= 6 ? 1 : 7, 1);
        return (await JustificantesDatos.DecisionesAsync(db, d, h))
            .Where(x => x.Decision == "SIN_PAGO")
            .Select(x => new OficialRow { EmpleadoId = x.ExpedienteID, FechaInhabil = x.Dia.Date })
            .ToList();
    }

    /// <summary>Premio de asistencia sobre el tiempo extra proyectado: se pierde con cualquier falta oficial.</summary>
    public static decimal PremioProyHe(List<OficialRow> oficiales) => oficiales.Count == 0 ? 1m : 0m;

    /// <summary>Fecha de la última falta oficial que quitó el premio (yyyy-MM-dd); null si no hay.</summary>
    public static string? ProyHeFech(List<OficialRow> oficiales)
        => oficiales.Count == 0 ? null : oficiales.Max(o => o.FechaInhabil).ToString("yyyy-MM-dd");
}
