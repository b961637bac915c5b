/*
 * Members of the attendance controller that its parts call and that stand in none of them, written
 * from their callers: the range calculation (one computed cell per employee and day, through the
 * module's day rules in AsistenciaCalculo over the active employees, their shifts, punches,
 * approved justifications and holidays), the payroll period a close is bound to (chosen as the
 * payroll-period default of the part's ElegirDefaultAsync) and the close calculation over it (the
 * ConstruirSemana piece's week, ConstruirSemanaAsync), the
 * full-HR check, the database's current date, the absence dates of a computed row, the load
 * template's reads and the week start. The statement of the Atractiva export is
 * not in the source (compile-only AsistenciaDatosSql.Atractiva).
 */
using System.Data;
using System.Text.Json.Serialization;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController
{
    public sealed partial class FilaSemana
    {
        /// <summary>Expediente del trabajador (el Id de la fila).</summary>
        [JsonIgnore] public int Personal { get => Id; set => Id = value; }
    }

    /// <summary>Período de nómina al que se liga un cierre (número, ejercicio, tipo y fechas).</summary>
    public sealed class PeriodoCierre
    {
        public int Numero { get; set; }
        public int Ejercicio { get; set; }
        public int IdTipo { get; set; }
        public string? Tipo { get; set; }
        public DateTime Ini { get; set; }
        public DateTime Fin { get; set; }
        public bool EsSemanal { get; set; }
    }

    /// <summary>
    /// Período de cierre al entrar a Asistencia: el período de nómina que ElegirDefaultAsync escoge
    /// (tipo explícito, el de más empleados o el semanal) y la lista de tipos.
    /// </summary>
    private async Task<(PeriodoCierre? Periodo, List<TipoPeriodo> Tipos)> PeriodoCierreAsync(DateTime? fecha, int? tipo)
    {
        var (p, tipos) = await ElegirDefaultAsync(tipo, fecha);
        return (p == null ? null : new PeriodoCierre
        {
            Numero = p.IDPeriodo, Ejercicio = p.Ejercicio, IdTipo = p.IDTipoPeriodo, Tipo = p.Tipo,
            Ini = p.Ini, Fin = p.Fin, EsSemanal = p.EsSemanal
        }, tipos);
    }

    /// <summary>
    /// Cálculo de cierre: la semana de cierre de la pieza ConstruirSemana (ConstruirSemanaAsync) sobre el período
    /// de nómina completo cuando lo hay, si no la semana que empieza en <paramref name="ini"/>.
    /// </summary>
    private Task<Semana> CalcularCierreAsync(IDbConnection db, PeriodoCierre? periodo, DateTime ini, int? centro)
        => ConstruirSemanaAsync((Microsoft.Data.SqlClient.SqlConnection)db, periodo?.Ini ?? ini.Date, periodo?.Fin ?? ini.Date.AddDays(6), true, centro, null, periodo);

    /// <summary>Acceso completo de RH (no solo nómina): la misma capacidad que permite editar asistencia.</summary>
    private bool RhCompleto() => PuedeEditar();

    /// <summary>
    /// Calcula cada día de <paramref name="desde"/> a <paramref name="hasta"/> para los empleados
    /// activos del alcance (opcionalmente de un centro o de un solo expediente): una celda por día
    /// con el estado de AsistenciaCalculo.Calcular, más faltas, retardos y tiempo extra de la fila.
    /// </summary>
    private async Task<Semana> CalcularRangoAsync(IDbConnection db, DateTime desde, DateTime hasta,
        int? centro = null, bool cierre = false, PeriodoCierre? pn = null, int? soloEmpleado = null)
    {
        desde = desde.Date; hasta = hasta.Date;
        var s = new Semana { Lunes = desde.ToString("yyyy-MM-dd"), Domingo = hasta.ToString("yyyy-MM-dd") };
        if (pn != null) { s.Periodo = pn.Numero; s.Ejercicio = pn.Ejercicio; s.IdTipoPeriodo = pn.IdTipo; s.TipoPeriodo = pn.Tipo; }
        if (cierre && hasta >= DateTime.Today)
            s.Bloqueos.Add($"El período llega hasta el {hasta:yyyy-MM-dd}: la asistencia se puede cerrar a partir del {hasta.AddDays(1):yyyy-MM-dd}.");
        var emps = await PersonalDatos.ActivosConCentroYTurnoAsync(db);
        var alcance = await AlcanceAsync(db);
        if (alcance != null) emps = emps.Where(e => e.CentroId is int c && alcance.Contains(c)).ToList();
        if (alcance != null && alcance.Count == 0) s.Avisos.Add("Tu cuenta no tiene centros de trabajo en Acceso.");
        if (centro != null && centro > 0) emps = emps.Where(e => e.CentroId == centro).ToList();
        if (soloEmpleado != null && soloEmpleado > 0) emps = emps.Where(e => e.Id == soloEmpleado).ToList();
        if (emps.Count == 0) return s;

        var ids = emps.Select(e => e.Id).ToList();
        var turnos = (await TurnosDatos.ActivosAsync(db)).ToDictionary(t => t.Id);
        var centros = await PersonalDatos.NombresCentrosActivosAsync(db);
        // Punches run through two days after the end, so a night shift's window still finds them.
        var chk = (await ChecadasDatos.DeEmpleadosAsync(db, ids, desde, hasta.AddDays(2)))
            .GroupBy(c => c.ExpedienteId).ToDictionary(g => g.Key, g => g.ToList());
        var festivos = new Dictionary<DateTime, string>();
        foreach (var (dia, nombre) in await FestivosDatos.RangoAsync(db, desde, hasta)) festivos[dia.Date] = nombre;
        for (var a = desde.Year; a <= hasta.Year; a++)
            foreach (var (dia, nombre) in AsistenciaCalculo.FestivosLey(a)) festivos.TryAdd(dia.Date, nombre);
        var just = await JustificantesDatos.VigentesAsync(db, desde, hasta);
        var ahora = DateTime.Now;

        foreach (var e in emps.OrderBy(e => e.NombreCompleto, StringComparer.OrdinalIgnoreCase))
        {
            var t = e.TurnoId is int tid && turnos.TryGetValue(tid, out var tt) ? tt : null;
            var fila = new FilaSemana
            {
                Id = e.Id, Nombre = e.NombreCompleto, Turno = t?.Nombre, CodigoExpediente = e.Id.ToString(),
                Centro = e.CentroId is int cid && centros.TryGetValue(cid, out var cn) ? cn : null
            };
            var propias = chk.GetValueOrDefault(e.Id) ?? new List<AsistenciaCalculo.Checada>();
            for (var f = desde; f <= hasta; f = f.AddDays(1))
            {
                var (v0, v1) = AsistenciaCalculo.Ventana(f, t!);
                var delDia = propias.Where(c => c.FechaHora >= v0 && c.FechaHora < v1).ToList();
                var j = just.FirstOrDefault(x => x.ExpedienteId == e.Id && x.FechaInicio.Date <= f && x.FechaFin.Date >= f);
                var d = AsistenciaCalculo.Calcular(f, t!, delDia, ahora, j?.Tipo!, festivos.GetValueOrDefault(f)!, 15, 15);
                fila.Dias.Add(new Celda
                {
                    Fecha = f.ToString("yyyy-MM-dd"), Codigo = d.Estado, Clase = d.Estado.ToLowerInvariant(), Texto = d.Texto,
                    Entrada = d.Entrada?.ToString("HH:mm"), Comida = d.Comida?.ToString("HH:mm"),
                    Regreso = d.Regreso?.ToString("HH:mm"), Salida = d.Salida?.ToString("HH:mm"), HeMin = d.ExtraMin
                });
                if (d.Estado == "FALTA") fila.Faltas++;
                if (d.Estado == "RETARDO") { fila.Retardos++; fila.RetardoMin += d.RetardoMin; }
            }
            s.Filas.Add(fila);
        }
        return s;
    }

    /// <summary>Días de la fila calculados como falta.</summary>
    private static IEnumerable<DateTime> FechasFalta(FilaSemana fila) =>
        fila.Dias.Where(c => c.Codigo == "FALTA").Select(c => DateTime.Parse(c.Fecha));

    /// <summary>Fecha actual del servidor de base de datos.</summary>
    private static Task<DateTime> FechaHoyAsync(IDbConnection db) => db.ExecuteScalarAsync<DateTime>("SELECT GETDATE()");

    /// <summary>
    /// Fichero Atractiva del trabajador: contenido original, versión filtrada para Enlace, período y
    /// código de expediente (compile-only statement AsistenciaDatosSql.Atractiva).
    /// </summary>
    private static Task<(string? Item1, string? Item2, string? Item3, string? Item4)> ResolverAtractivaAsync(IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<(string?, string?, string?, string?)>(AsistenciaDatosSql.Atractiva, new { id });

    /// <summary>
    /// Merges week rows into one summary per employee Id. Totals are added up, and code, centre
    /// and shift keep the latest non-null value. For example, two rows for Id 7 with 1 and 2
    /// absences give Faltas 3.
    /// </summary>
    private static void Acumular(Dictionary<int, ResumenFila> acc, IEnumerable<FilaSemana> filas)
    {
        foreach (var f in filas)
        {
            if (!acc.TryGetValue(f.Id, out var r))
                acc[f.Id] = r = new ResumenFila { Id = f.Id, Nombre = f.Nombre };
            // Codigo takes f.Codigo first, then CodigoExpediente, and otherwise keeps the
            // value already stored.
            r.Codigo = f.Codigo ?? f.CodigoExpediente ?? r.Codigo;
            r.Centro = f.Centro ?? r.Centro;
            r.Turno = f.Turno ?? r.Turno;
            // Only days whose Clase matches one of three fixed classes count as attendances.
            r.Asistencias += f.Dias.Count(c => Despacho.TextosDistintos(c.Clase, nsj.dltz(14288), 1)
                || Despacho.TextosDistintos(c.Clase, nsj.dltz(32482), 1)
                || Despacho.TextosDistintos(c.Clase, nsj.dltz(32483), 1));
            r.Faltas += f.Faltas;
            r.Retardos += f.Retardos;
            r.RetardoMin += f.RetardoMin;
            r.He2Min += f.He2Min;
            r.He3Min += f.He3Min;
            r.SalidasAnt += f.SalidasAnt;
            r.ExcesosComida += f.ExcesosComida;
            r.EnRevision += f.Dias.Count(c => Despacho.TextosDistintos(c.Clase, nsj.dltz(32480), 1));
            // Only incidence keys that pass the Despacho.TextosDistintos test are added; each key's count
            // accumulates across rows, starting at zero.
            foreach (var inc in f.Incidencias.Where(k => Despacho.TextosDistintos(k.Key, nsj.dltz(32389), 0)))
                r.Incidencias[inc.Key] = r.Incidencias.GetValueOrDefault(inc.Key) + inc.Value;
        }
    }

    /// <summary>
    /// Formats minutes as whole units, a separator and a zero-padded remainder, using the
    /// divisor from nsh.dltr; zero or negative input returns an empty string.
    /// </summary>
    private static string Hm(int min)
    {
        if (min <= 0) return "";
        var porHora = (int)nsh.dltr(1365);
        return (min / porHora) + nsj.dltz(9373) + (min % porHora).ToString(nsj.dltz(9663));
    }

    /// <summary>Fecha de hoy.</summary>
    private static DateTime Hoy() => DateTime.Today;

    /// <summary>Nombre, puesto e ingreso del expediente.</summary>
    private static Task<(string? Nombre, string? Puesto, DateTime? Ingreso)> EmpleadoBaseAsync(IDbConnection db, int id)
        => PersonalDatos.NombrePuestoIngresoAsync(db, id);

    /// <summary>Periodo de nómina mostrado al entrar a Asistencia.</summary>
    private sealed class PeriodoNomina
    {
        public int IDPeriodo { get; set; }
        public int IDTipoPeriodo { get; set; }
        public int Ejercicio { get; set; }
        public DateTime Ini { get; set; }
        public DateTime Fin { get; set; }
        public string Tipo { get; set; } = "";
        public bool EsSemanal { get; set; }
    }

    /// <summary>Tipo de periodo de la nómina; Actual marca el elegido.</summary>
    private sealed class TipoPeriodo
    {
        public int IDTipoPeriodo { get; set; }
        public int Id => IDTipoPeriodo;
        public string Nombre { get; set; } = "";
        public string? Estatus { get; set; }
        public int Empleados { get; set; }
        public bool Actual { get; set; }
    }

    /// <summary>Lecturas de asistencia que la plantilla de carga usa (la plantilla de turnos de PersonalDatos).</summary>
    private sealed class LecturasAsistencia
    {
        public Task<List<Modelos.PlantillaRow>> PlantillaDatosAsync(IDbConnection db, int? centro) => PersonalDatos.PlantillaTurnosAsync(db, centro);
    }

    private static readonly LecturasAsistencia _asis = new();
}

internal static class FechaSemanaExtensiones
{
    /// <summary>Primer día de la semana que contiene la fecha, empezando en <paramref name="inicio"/>.</summary>
    public static DateTime StartOfWeek(this DateTime f, DayOfWeek inicio)
        => f.Date.AddDays(-(((int)f.DayOfWeek - (int)inicio + 7) % 7));
}
