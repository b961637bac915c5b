/*
 * Members of AsistenciaCalculo that the live attendance boards (the controller's Tableros piece: semanal,
 * quincenal, tablero, tablero-dia, tablero-mensual, tablero-semanal, debug-asistencia) call and that
 * the class lacks, written from those callers. The boards' day list per employee is worked out with
 * the module's own readers (expedientes, shifts, rest rosters, shift history, punches, authorised
 * justifications, holidays) and AsistenciaCalculo.Calcular, and each day is named with the board's
 * states and classes. The periods (week, fortnight, day cut-off) and the per-employee accumulation
 * are the plain rules the callers' comments describe. The connection is the company's attendance
 * base, set for the request by the controller.
 */
using System.Data;
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class AsistenciaCalculo
{
    private static readonly AsyncLocal<Func<string?>?> _cs = new();

    /// <summary>Cadena de conexión de la base de asistencia de la petición en curso.</summary>
    public static string? Cs { get => _cs.Value?.Invoke(); set => _cs.Value = () => value; }

    /// <summary>La conexión de la petición se resuelve solo cuando un tablero abre la base.</summary>
    public static void UsarConexion(Func<string?> cs) => _cs.Value = cs;

    /// <summary>Abre la base de asistencia de la empresa de la petición.</summary>
    public static async Task<SqlConnection> AbrirAsync()
    {
        var db = new SqlConnection(Cs);
        await db.OpenAsync();
        return db;
    }

    /// <summary>Filtro de expedientes de la petición (lista separada por comas); null = todos.</summary>
    public static string? PassFiltro() => null;

    /// <summary>Lunes de la semana de la fecha.</summary>
    public static DateTime LunesDe(DateTime f) => ReglasMovilAsistencia.LunesDe(f);

    /// <summary>Días que faltan para llegar al lunes (0 si ya es lunes).</summary>
    public static int LunesOffset(DateTime f) => (8 - (int)f.DayOfWeek) % 7;

    /// <summary>Número de semana ISO.</summary>
    public static int NumeroSemana(DateTime f) => ISOWeek.GetWeekOfYear(f);

    /// <summary>Semana lunes–domingo de la fecha, con su número y año ISO.</summary>
    public static (DateTime Inicio, DateTime Fin, int Numero, int Anio) SemanaActual(DateTime f)
    {
        var l = LunesDe(f);
        return (l, l.AddDays(6), ISOWeek.GetWeekOfYear(l), ISOWeek.GetYear(l));
    }

    /// <summary>Quincena de la fecha: del 1 al 15 o del 16 al fin de mes, con su número (1–24) y año.</summary>
    public static (DateTime Inicio, DateTime Fin, int Numero, int Anio) QuincenaActual(DateTime f)
    {
        var d = f.Date;
        var primera = d.Day <= 15;
        var ini = new DateTime(d.Year, d.Month, primera ? 1 : 16);
        var fin = primera ? new DateTime(d.Year, d.Month, 15) : new DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month));
        return (ini, fin, (d.Month - 1) * 2 + (primera ? 1 : 2), d.Year);
    }

    /// <summary>Semanas sábado→viernes que cubren el rango, recortadas a él.</summary>
    public static IEnumerable<(DateTime, DateTime)> SemanasQuincena(DateTime ini, DateTime fin)
    {
        for (var s = ini.Date; s <= fin.Date;)
        {
            var e = s.AddDays((5 - (int)s.DayOfWeek + 7) % 7);
            if (e > fin.Date) e = fin.Date;
            yield return (s, e);
            s = e.AddDays(1);
        }
    }

    /// <summary>Hora de corte del día (clave asistencia_corte, HH:mm); null si no está configurada.</summary>
    public static async Task<TimeSpan?> CorteDiaAsync(CancellationToken ct)
    {
        await using var db = await AbrirAsync();
        return TimeSpan.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "asistencia_corte"), out var c) ? c : null;
    }

    /// <summary>El "hoy" de trabajo: antes de la hora de corte sigue contando el día anterior.</summary>
    public static DateTime HoyAl(DateTime hoy, TimeSpan? corte)
        => corte.HasValue && DateTime.Now.TimeOfDay < corte.Value ? hoy.Date.AddDays(-1) : hoy.Date;

    public static async Task<DateTime> HoyAlAsync(CancellationToken ct) => HoyAl(DateTime.Today, await CorteDiaAsync(ct));

    /// <summary>
    /// Empleados activos con empresa (centro), área (departamento) y su turno: días laborables por
    /// semana y minutos de jornada. <paramref name="filtro"/> se agrega al WHERE tal cual.
    /// </summary>
    public static string SqlEmpresasYEmpleados(string filtro = "") =>
        @"SELECT e.Id, e.Codigo, e.NombreCompleto AS Nombre, p.Nombre AS Puesto, e.TurnoId, e.CentroTrabajoId,
                 c.Nombre AS Centro, d.Nombre AS Area, e.FechaIngreso AS Ingreso,
                 LEN(REPLACE(ISNULL(t.Dias, ''), '0', '')) AS Dias,
                 ISNULL((DATEDIFF(MINUTE, t.Entrada, t.Salida) + 1440) % 1440 - ISNULL(t.Comida, 0), 0) AS JornadaMin
          FROM (SELECT x.*, x.Id AS ExpedienteId FROM ECP_EmpleadoExpediente x) e
          LEFT JOIN ECP_CentroTrabajo c ON c.Id = e.CentroTrabajoId
          LEFT JOIN ECP_DepartamentoTrabajo d ON d.Id = e.DepartamentoId
          LEFT JOIN ECP_Puesto p ON p.Id = e.PuestoId
          LEFT JOIN asist.Turnos t ON t.Id = e.TurnoId
          WHERE e.Estatus = 'ACTIVO' " + filtro + @"
          ORDER BY c.Nombre, d.Nombre, e.NombreCompleto";

    private static List<int>? Ids(string? pf) =>
        pf == null ? null : pf.Split(',').Select(x => int.TryParse(x, out var n) ? n : 0).Where(n => n > 0).ToList();

    public static Task<Dictionary<int, List<Dia>>> CalcularSemanaAsync(DateTime desde, DateTime hasta, string? pf,
        SqlConnection? db = null, object? verifExcepcion = null, object? esquemaAbierto = null, object? cabECtx = null)
        => CalcularSemanaAsync(desde, hasta, Ids(pf), db, verifExcepcion, esquemaAbierto, cabECtx);

    /// <summary>
    /// Los días de cada empleado activo en el rango, leídos con AsistenciaCalculo.Calcular sobre su
    /// turno del día (historial de turnos y rol de descanso), sus checadas, su justificante
    /// autorizado y el festivo del día. Sin filtro se calculan todos.
    /// </summary>
    public static async Task<Dictionary<int, List<Dia>>> CalcularSemanaAsync(DateTime desde, DateTime hasta, IEnumerable<int>? filtro,
        SqlConnection? db = null, object? verifExcepcion = null, object? esquemaAbierto = null, object? cabECtx = null)
    {
        var propia = db == null;
        db ??= await AbrirAsync();
        try
        {
            var emps = (await db.QueryAsync<EmpDia>(SqlEmpresasYEmpleados())).ToList();
            if (filtro != null) { var f = filtro.ToHashSet(); emps = emps.Where(e => f.Contains(e.Id)).ToList(); }
            var ids = emps.Select(e => e.Id).ToList();
            var res = new Dictionary<int, List<Dia>>();
            if (ids.Count == 0) return res;
            var turnos = await RelojAsistencia.TurnosAsync(db, null);
            var roles = await RelojAsistencia.RolesDescansoAsync(db, ids, desde, hasta);
            var hist = await RelojAsistencia.TurnosPeriodoAsync(db, ids, desde, hasta, false);
            var chk = await RelojAsistencia.ChecadasAsync(db, ids, desde, hasta.AddDays(2));
            var just = await JustificantesDatos.VigentesAsync(db, desde, hasta);
            var fest = (await FestivosDatos.RangoAsync(db, desde, hasta)).ToDictionary(x => x.Dia.Date, x => x.Nombre);
            var ahora = DateTime.Now;
            foreach (var e in emps)
            {
                var dias = new List<Dia>();
                for (var d = desde.Date; d <= hasta.Date; d = d.AddDays(1))
                {
                    var tid = RelojAsistencia.TurnoDelDia(hist, e.Id, d, e.TurnoId);
                    var t0 = turnos.FirstOrDefault(t => t.Id == tid);
                    var t = t0 == null ? null : RelojAsistencia.ConRolDescanso(t0, roles, e.Id)?.EnFecha(d, turnos);
                    var (ini, fin) = t == null ? (d, d.AddDays(1)) : RelojAsistencia.VentanaDia(d, t);
                    var ch = chk.Where(c => c.ExpedienteId == e.Id && c.FechaHora >= ini && c.FechaHora < fin).ToList();
                    var jus = just.FirstOrDefault(j => j.ExpedienteId == e.Id && j.FechaInicio.Date <= d && j.FechaFin.Date >= d);
                    var dia = Calcular(d, t!, ch, ahora, jus?.Tipo!, fest.GetValueOrDefault(d)!, 15, 15);
                    dia.Fecha = d;
                    dia.EsLaborable = t?.Labora(d) ?? false;
                    dia.PreIngreso = e.Ingreso.HasValue && d < e.Ingreso.Value.Date;
                    dia.Observa = dia.Texto;
                    Nombrar(dia);
                    dias.Add(dia);
                }
                res[e.Id] = dias;
            }
            return res;
        }
        finally { if (propia) await db.DisposeAsync(); }
    }

    /// <summary>Estado y clase del tablero para el estado del cálculo del día.</summary>
    private static void Nombrar(Dia d)
    {
        (d.Estado, d.Clase) = d.Estado switch
        {
            _ when d.PreIngreso => ("Sin alta", "pre-ingreso"),
            "A_TIEMPO" or "MEDIA_JORNADA" => ("Asistencia", "ordinario"),
            "RETARDO" => ("Retardo", "retardo"),
            "FALTA" => ("Falta", "falta"),
            "CAPTURAR_ENTRADA" or "FALTA_CHECADA_ENTRADA" => ("Ausencia", "ausencia"),
            "PENDIENTE" => ("En proceso", "ordinario"),
            "JUSTIFICADO" when (d.Justificante ?? "").Contains("VACACIONES", StringComparison.OrdinalIgnoreCase) => ("Vacaciones", "vacaciones"),
            "JUSTIFICADO" when (d.Justificante ?? "").Contains("patron", StringComparison.OrdinalIgnoreCase) => ("Incapacidad paga empresa", "ordinario"),
            "JUSTIFICADO" when (d.Justificante ?? "").Contains("INCAPACIDAD", StringComparison.OrdinalIgnoreCase) => ("Incapacidad IMSS", "permiso"),
            "JUSTIFICADO" when (d.Justificante ?? "").Contains("PERMISO", StringComparison.OrdinalIgnoreCase) => ("Permiso", "permiso"),
            "JUSTIFICADO" => ("Ausencia justificada", "permiso"),
            "DESCANSO" => ("Descanso", "descanso"),
            "DESCANSO_LABORADO" => ("Descanso laborado", "descanso"),
            "PERMISO" => ("Feriado", "descanso"),
            "FESTIVO_LABORADO" => ("Feriado laborado", "ordinario"),
            _ => ("Sin turno", "inhabil"),
        };
        d.InformacionEnCaptura = d.Estado == "En proceso";
    }

    /// <summary>Fila de día con dato (checada) por (expediente, yyyy-MM-dd).</summary>
    public sealed record DiaConDato(int ExpedienteId, string Fecha);

    /// <summary>Días del rango en que cada empleado tiene checadas.</summary>
    public static async Task<Dictionary<(int, string), DiaConDato>> LeerDiasAsync(SqlConnection db, DateTime desde, DateTime hasta, string? pf)
    {
        var ids = Ids(pf) ?? (await db.QueryAsync<EmpDia>(SqlEmpresasYEmpleados())).Select(e => e.Id).ToList();
        var res = new Dictionary<(int, string), DiaConDato>();
        if (ids.Count == 0) return res;
        foreach (var c in await ChecadasDatos.DeEmpleadosAsync(db, ids, desde.Date, hasta.Date.AddDays(1)))
            res.TryAdd((c.ExpedienteId, c.FechaHora.ToString("yyyy-MM-dd")), new DiaConDato(c.ExpedienteId, c.FechaHora.ToString("yyyy-MM-dd")));
        return res;
    }

    /// <summary>Último día del rango con alguna checada; null si no hay.</summary>
    public static async Task<DateTime?> UltimoDiaConDatoAsync(SqlConnection db, string? pf, DateTime desde, DateTime hasta)
    {
        var dias = await LeerDiasAsync(db, desde, hasta, pf);
        return dias.Count == 0 ? null : dias.Values.Max(x => DateTime.ParseExact(x.Fecha, "yyyy-MM-dd", CultureInfo.InvariantCulture));
    }

    /// <summary>
    /// Días del rango posteriores al último dato. Esta versión no guarda historial por día: se leen
    /// con el mismo cálculo, por (expediente, yyyy-MM-dd).
    /// </summary>
    public static async Task<Dictionary<(int ExpedienteId, string Fecha), Dia>> LeerTodoNominaAsync(SqlConnection db, DateTime desde, DateTime hasta,
        string? pf, bool incluirAdMax = false)
    {
        var res = new Dictionary<(int ExpedienteId, string Fecha), Dia>();
        foreach (var (id, dias) in await CalcularSemanaAsync(desde, hasta, pf, db))
            foreach (var d in dias) res[(id, d.Fecha.ToString("yyyy-MM-dd"))] = d;
        return res;
    }

    /// <summary>Marca como previos al ingreso los días del rango anteriores a la alta del expediente.</summary>
    public static Task InyectarCiclosExpedienteAsync(SqlConnection db, List<EmpDia> emps, Dictionary<int, List<Dia>> cal,
        DateTime desde, DateTime hasta, string? pf)
    {
        foreach (var e in emps)
            if (e.Ingreso.HasValue && cal.TryGetValue(e.Id, out var dias))
                foreach (var d in dias.Where(d => d.Fecha >= desde && d.Fecha <= hasta && d.Fecha < e.Ingreso.Value.Date))
                { d.PreIngreso = true; Nombrar(d); }
        return Task.CompletedTask;
    }

    /// <summary>Minutos trabajados del día.</summary>
    public static int MinDia(Dia d) => (int)Math.Round((d.Horas ?? 0) * 60);

    /// <summary>Minutos de tiempo extra del día aún en curso (sin cerrar).</summary>
    public static int MinPendienteDia(Dia d) => d.InformacionEnCaptura ? d.ExtraMin : 0;

    /// <summary>Estados en que el día tiene checadas.</summary>
    public static bool EstadoConChecada(string estado) =>
        estado is "Asistencia" or "Retardo" or "Ausencia" or "Descanso laborado" or "Feriado laborado" or "En proceso";

    /// <summary>Trabajo en día no laborable: horas registradas que no cuentan como jornada.</summary>
    public static bool TrabajoNoContabilizable(Dia d) => !d.EsLaborable && MinDia(d) > 0;

    /// <summary>Ausencia por cálculo: un día contado que registró 0 horas resta de la cuenta.</summary>
    public static int AjustarAusenciaPorCalculo(decimal dia, bool conMinutos, bool noContabilizable)
        => conMinutos || noContabilizable ? 0 : -(int)dia;

    /// <summary>Diferencia del día contra su horario, en minutos: extra menos retardo, salida anticipada y exceso de comida.</summary>
    public static int DifDia(Dia d) => d.ExtraMin - d.RetardoMin - d.SalidaAntesMin - d.ExcesoComidaMin;

    /// <summary>Baja incompleta: el día cuenta su diferencia como cualquier otro.</summary>
    public static int BajaIncompleta(Dia d) => DifDia(d);

    /// <summary>Suma el día a los contadores del empleado.</summary>
    public static void AcumularDia(EmpAcum acc, Dia d)
    {
        if (d.PreIngreso) return;
        switch (d.Clase)
        {
            case "retardo": acc.Retardos++; acc.Ret++; acc.PorMinutos += d.RetardoMin; break;
            case "ausencia": acc.Ausencias++; break;
            case "falta": acc.Faltas++; acc.Falt++; break;
            case "permiso": case "vacaciones": acc.Just++; break;
        }
        if (d.IncBaja && d.Clase != "falta") { acc.Faltas++; acc.Falt++; }
        if (EstadoConChecada(d.Estado)) { acc.Asist++; if (d.EsLaborable) acc.Neto++; }
        if (d.EsLaborable) acc.HeTrabaja += d.ExtraMin;
        if (TrabajoNoContabilizable(d)) acc.HeDescansa += MinDia(d);
    }

    /// <summary>Suma el día solo si cae en el periodo.</summary>
    public static void AcumularDiaAFecha(EmpAcum acc, Dia d, DateTime desde, DateTime hasta, bool vivo)
    {
        if (d.Fecha >= desde.Date && d.Fecha <= hasta.Date) AcumularDia(acc, d);
    }

    /// <summary>El día tiene checada de reloj (o así lo fija el expediente).</summary>
    public static bool TieneBiometricoBase(Dia d, bool? biomOverride) => biomOverride ?? (d.Entrada != null && !string.IsNullOrEmpty(d.Canal));

    /// <summary>
    /// Antes del primer día con checada de reloj no hay registro que pruebe la falta: las faltas de
    /// esa parte quedan sin registro. Las del tramo vivo se quedan.
    /// </summary>
    public static void ClasificarFaltasBaseVsVivo(List<Dia> baseLocal, List<Dia> vivoLocal)
    {
        if (vivoLocal.Count == 0 && !baseLocal.Any(d => d.Entrada != null)) return;
        foreach (var d in baseLocal.Where(d => d.Clase == "falta" && d.Entrada == null))
        { d.Estado = "Sin registro"; d.Clase = "inhabil"; }
    }

    /// <summary>Ajuste guardado de un día (clase fijada sobre el calculado).</summary>
    public sealed record AjusteGuardado(string Clase);

    /// <summary>Guarda la clase y etiqueta del día en asist_ajustes.</summary>
    public static async Task AplicarAjusteDiaAsync(int empleadoId, string fecha, string clase, string etq, int? usuarioId)
    {
        await using var db = await AbrirAsync();
        await db.ExecuteAsync(
            @"DELETE FROM asist_ajustes WHERE ExpedienteId = @empleadoId AND Fecha = @fecha;
              INSERT INTO asist_ajustes (ExpedienteId, Fecha, Clase, Etiqueta, UsuarioId) VALUES (@empleadoId, @fecha, @clase, @etq, @usuarioId)",
            new { empleadoId, fecha, clase, etq, usuarioId });
    }

    /// <summary>Día con el que cuenta una fecha: la fecha misma, sin hora.</summary>
    public static Func<DateTime, DateTime> GetCuentaDia() => d => d.Date;

    /// <summary>Campos del día que usan los tableros.</summary>
    public sealed partial class Dia
    {
        public DateTime Fecha { get; set; }
        public string Clase { get; set; } = "";
        public bool IncBaja { get; set; }
        public bool EsLaborable { get; set; }
        public bool PreIngreso { get; set; }
        public bool InformacionEnCaptura { get; set; }
        public string? Observa { get; set; }
        public int IncN { get; set; }
        public string? SrcLen { get; set; }
        public string? Icon { get; set; }
        public List<double?>? DescansoEn { get; set; }
    }
}

/// <summary>Lo que el tablero del día lee de la lista de días calculados de un empleado.</summary>
public static class AsistenciaDiasEmpleado
{
    extension(List<AsistenciaCalculo.Dia> dias)
    {
        /// <summary>El empleado tiene algún día laborable en el periodo calculado.</summary>
        public bool EsLaborable => dias.Any(d => d.EsLaborable);
    }
}
