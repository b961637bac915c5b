/*
 * Piece of RelojAsistencia written from its caller, the week calculation of the attendance
 * controller (the ConstruirSemana piece, ConstruirSemanaAsync): the readers of one week (exclusions, centre
 * assignments, employees, shifts, punches, rest rosters, shift history, first punch, payroll
 * mnemonics, perceptions and weekly period) and the day rules (shift of the day, its rest roster,
 * punch window, reading of the day, shift note). Each joins the module's own reader or rule; the
 * day is read by AsistenciaCalculo.Calcular and its state named as the week calculation names it.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class RelojAsistencia
{
    /// <summary>Exclusiones del rango: (expediente, día, concepto).</summary>
    public static Task<List<(int ExpedienteId, DateTime Fecha, string Clave)>> ExcluidasAsync(IDbConnection db, DateTime ini, DateTime fin)
        => ExclusionesDatos.RangoAsync(db, ini, fin);

    /// <summary>Llave de una exclusión: expediente, día y concepto.</summary>
    public static string ClaveExclusion(int expedienteId, DateTime fecha, string concepto)
        => $"{expedienteId}|{fecha:yyyy-MM-dd}|{concepto}";

    /// <summary>
    /// Asignación a centro de cada empleado activo con centro: (expediente, centro, desde, hasta, nombre
    /// del centro). El expediente guarda su centro vigente, que rige toda la semana.
    /// </summary>
    public static async Task<List<(int, int, DateTime, DateTime?, string?)>> ExpedientesAsync(IDbConnection db, DateTime ini, DateTime fin)
    {
        var centros = await PersonalDatos.NombresCentrosActivosAsync(db);
        return (await PersonalDatos.ActivosConCentroYTurnoAsync(db))
            .Where(e => e.CentroId != null)
            .Select(e => (e.Id, e.CentroId!.Value, DateTime.MinValue, (DateTime?)null, centros.GetValueOrDefault(e.CentroId.Value)))
            .ToList();
    }

    public static Task<List<EmpCierre>> EmpleadosAsync(IDbConnection db, List<int> ids) => PersonalDatos.ParaCierreAsync(db, ids);

    public static Task<List<AsistenciaCalculo.Turno>> TurnosAsync(IDbConnection db, IDbTransaction? tx) => TurnosDatos.ActivosAsync(db, tx);

    public static Task<List<AsistenciaCalculo.Checada>> ChecadasAsync(IDbConnection db, List<int> ids, DateTime ini, DateTime fin)
        => ChecadasDatos.DeEmpleadosAsync(db, ids, ini, fin);

    public static Task<Dictionary<int, RolDescanso>> RolesDescansoAsync(IDbConnection db, IEnumerable<int> ids, DateTime ini, DateTime fin)
        => AsistenciaDescanso.CargarAsync(db, ids, ini, fin);

    public static Task<Dictionary<int, List<TurnoPeriodo>>> TurnosPeriodoAsync(IDbConnection db, IEnumerable<int> ids, DateTime ini, DateTime fin, bool sinPermutas)
        => AsistenciaTurnoHist.CargarAsync(db, ids, ini, fin, sinPermutas);

    public static Task<DateTime?> PrimeraChecadaAsync(IDbConnection db) => ChecadasDatos.PrimeraAsync(db);

    /// <summary>Mnemónicos de incidencia de la nómina con su descripción.</summary>
    public static Task<List<(string Mnemonico, string Descripcion)>> ConceptosAsync(IDbConnection ndb) => NominaLecturaDatos.TiposIncidenciaAsync(ndb);

    /// <summary>Números de percepción de la nómina.</summary>
    public static Task<List<int>> PercepcionesAsync(IDbConnection ndb) => NominaLecturaDatos.PercepcionesAsync(ndb);

    /// <summary>El periodo semanal de la nómina que contiene el lunes: número, ejercicio, tipo, nombre y fechas (0 si no hay).</summary>
    public static async Task<(int Numero, int Ejercicio, int IdTipo, string Tipo, DateTime Ini, DateTime Fin)> PeriodoEnDiaAsync(IDbConnection ndb, DateTime lunes)
    {
        var p = await NominaLecturaDatos.PeriodoSemanalAsync(ndb, lunes);
        return (p.IDPeriodo, p.Ejercicio, p.IDTipoPeriodo, p.TipoPeriodo, p.FechaInicio, p.FechaFin);
    }

    public static int? TurnoDelDia(Dictionary<int, List<TurnoPeriodo>> hist, int expedienteId, DateTime fecha, int? actual)
        => AsistenciaTurnoHist.TurnoEn(hist, expedienteId, fecha, actual);

    public static AsistenciaCalculo.Turno? ConRolDescanso(AsistenciaCalculo.Turno? t, Dictionary<int, RolDescanso> roles, int expedienteId)
        => AsistenciaDescanso.Aplicar(t!, roles, expedienteId);

    public static (DateTime Inicio, DateTime Fin) VentanaDia(DateTime fecha, AsistenciaCalculo.Turno? t) => AsistenciaCalculo.Ventana(fecha, t!);

    public static string? NotaTurno(Dictionary<int, List<TurnoPeriodo>> hist, int expedienteId, DateTime fecha)
        => AsistenciaTurnoHist.NotaEn(hist, expedienteId, fecha);

    /// <summary>
    /// El día leído con AsistenciaCalculo.Calcular (justificante, festivo, mínimo y bloque de tiempo
    /// extra), con su estado nombrado como lo nombra la semana.
    /// </summary>
    public static AsistenciaCalculo.Dia InterpretarDia(DateTime fecha, AsistenciaCalculo.Turno? t, IEnumerable<AsistenciaCalculo.Checada> checadas,
        DateTime ahora, string? justificante, string? festivo, int heMinimo, int heBloque)
    {
        var d = AsistenciaCalculo.Calcular(fecha, t!, checadas, ahora, justificante!, festivo!, heMinimo, heBloque);
        d.Estado = EstadoSemana(d.Estado);
        return d;
    }

    /// <summary>Estado del cálculo del día → estado de la celda de la semana.</summary>
    private static string EstadoSemana(string estado) => estado switch
    {
        "A_TIEMPO" or "MEDIA_JORNADA" => "completa",
        "RETARDO" => "retardo",
        "FALTA" => "falta",
        "CAPTURAR_ENTRADA" => "sin_checar",
        "PENDIENTE" => "en_proceso",
        "FALTA_CHECADA_ENTRADA" => "incompleta",
        "JUSTIFICADO" => "justificada",
        "DESCANSO" => "descanso",
        "DESCANSO_LABORADO" => "descanso_trabajado",
        "PERMISO" => "festivo",
        "FESTIVO_LABORADO" => "festivo_trabajado",
        "SIN_TURNO" => "sin_turno",
        _ => estado.ToLowerInvariant(),
    };
}
