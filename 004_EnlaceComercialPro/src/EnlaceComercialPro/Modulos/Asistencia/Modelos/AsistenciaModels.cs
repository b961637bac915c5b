// Modulos/Asistencia/Modelos/AsistenciaModels.cs
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

/// <summary>
/// Holds an employee with two sets of shift data side by side: the assigned shift (TurnoId, Turno,
/// Entrada, Salida) and a separate TurnoPlanta with its own entry and exit, all times kept as
/// strings rather than TimeSpan.
/// </summary>
public sealed class EmpTurnoRow
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public int? CentroId { get; set; }
    public string? Centro { get; set; }
    public string? Departamento { get; set; }
    public int? TurnoId { get; set; }
    public int? TurnoCentroId { get; set; }
    public string? Turno { get; set; }
    public string? Entrada { get; set; }
    public string? Salida { get; set; }
    public string? TurnoPlanta { get; set; }
    public string? PlantaEntrada { get; set; }
    public string? PlantaSalida { get; set; }
}

/// <summary>
/// Carries the local shift references (TurnoId, TurnoCentroId) together with IdTurnoCpq and
/// EstadoCpq, so one record can hold both shift identifiers at once.
/// </summary>
public sealed class EmpCpqTurno
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public int? CentroId { get; set; }
    public string? Centro { get; set; }
    public int? TurnoId { get; set; }
    public string? Turno { get; set; }
    public int? TurnoCentroId { get; set; }
    public string? Codigo { get; set; }
    public int? IdTurnoCpq { get; set; }
    public string? EstadoCpq { get; set; }
    public DateTime? FechaIngreso { get; set; }
    public int IDEmpleado { get; set; }
    public string? CVEJornada { get; set; }
    public int? IDPeriodicidad { get; set; }
}

public sealed class TurnoCpq
{
    public int IdTurno { get; set; }
    public string Nombre { get; set; }
    public decimal? Horas { get; set; }
    public string? Jornada { get; set; }
    public string? CVEJornada { get; set; }
    public int? IDPeriodicidad { get; set; }
    public string? Entrada { get; set; }
    public string? Salida { get; set; }
}

/// <summary>
/// Entry and exit are strings here, while TurnoCentroRow holds the same kind of values as TimeSpan.
/// </summary>
public sealed class TurnoEnlace
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public int? CentroId { get; set; }
    public string Entrada { get; set; }
    public string Salida { get; set; }
    public int Comida { get; set; }
    public int Tolerancia { get; set; }
    public string Dias { get; set; }
}

public sealed class TurnoCentroRow
{
    public int Id { get; set; }
    public string Nombre { get; set; } = "";
    public int? CentroTrabajoId { get; set; }
    public TimeSpan HoraEntrada { get; set; }
    public TimeSpan HoraSalida { get; set; }
    public int ComidaMin { get; set; }
    public int ToleranciaMin { get; set; }
    public string Dias { get; set; } = "";
    public string? HorarioDias { get; set; }
    public string? Rotacion { get; set; }
    public bool Activo { get; set; }

    /// <summary>
    /// True only when Rotacion is "Fija" and HorarioDias is "si", both compared ignoring case; a
    /// null in either property gives false.
    /// </summary>
    public bool Fijo =>
        string.Equals(Rotacion, "Fija", StringComparison.OrdinalIgnoreCase)
        && string.Equals(HorarioDias, "si", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Joins entry, exit, meal minutes and days, e.g. 07:00, 15:30, 30 and "LMMJV" give
    /// "07:00-15:30-30-LMMJV"; name, centre, tolerance and Activo are left out, so rows differing
    /// only in those share a key, and hh drops any whole-day part of a TimeSpan.
    /// </summary>
    public string Clave => $"{HoraEntrada:hh\\:mm}-{HoraSalida:hh\\:mm}-{ComidaMin}-{Dias}";
}

/// <summary>
/// An employee reduced to code, department, shift id and hire date, with no work centre.
/// </summary>
public sealed class EmpDepto
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public string? Codigo { get; set; }
    public string? Departamento { get; set; }
    public int? TurnoId { get; set; }
    public DateTime? FechaIngreso { get; set; }
}

/// <summary>
/// Carries the same four parts that TurnoCentroRow.Clave joins (Ent, Sal, Comida, Dias), but here
/// each one may be null.
/// </summary>
public sealed class PlantillaRow
{
    public string? Codigo { get; set; }
    public string Nombre { get; set; }
    public string? Departamento { get; set; }
    public int? CentroId { get; set; }
    public int IdCentro => CentroId ?? 0;
    public string? Centro { get; set; }
    public string? Turno { get; set; }
    public TimeSpan? Ent { get; set; }
    public TimeSpan? Sal { get; set; }
    public int? Comida { get; set; }
    public string? Dias { get; set; }
}

public sealed class EmpXl
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public string? Codigo { get; set; }
    public string? Nss { get; set; }
    public int? CentroId { get; set; }
    public string? Centro { get; set; }
    public int? TurnoId { get; set; }
    public string? Turno { get; set; }
    public DateTime? FechaIngreso { get; set; }
}
