/*
 * The employee file as captured (ExpedienteDto), as a dashboard row (ExpedienteFila), the schema
 * flags of the files table (EsquemaExpedientes) and one pending item of a file
 * (PendienteExpediente). Written from their callers: ExpedientesDatos, ExpedientesPersonalController,
 * MovilPersonalDatos, ReglasMovilPersonal, ExpedientesTableroDatos, ExpedienteReglas.
 */
namespace EnlaceComercialPro.Modulos.Personal.Modelos;

/// <summary>
/// A mutable class with public setters where every member but Id is nullable, so an unset text,
/// date, amount or code stays null instead of becoming empty text or zero; Id starts at 0.
/// </summary>
public sealed class ExpedienteDto
{
    public int Id { get; set; }
    public string? NombreCompleto { get; set; }
    public string? ApellidoPaterno { get; set; }
    public string? ApellidoMaterno { get; set; }
    public string? Nombre { get; set; }
    public string? Curp { get; set; }
    public string? Rfc { get; set; }
    public string? Nss { get; set; }
    public string? CodigoPostal { get; set; }
    public string? Correo { get; set; }
    public string? Telefono { get; set; }
    public DateTime? FechaIngreso { get; set; }
    /// <summary>
    /// SalarioDiario and Sdi are decimal? rather than double, so amounts keep exact decimal digits
    /// and null stays apart from a captured 0.
    /// </summary>
    public decimal? SalarioDiario { get; set; }
    public decimal? Sdi { get; set; }
    public string? Periodicidad { get; set; }
    public string? Puesto { get; set; }
    public string? Departamento { get; set; }
    public string? Entidad { get; set; }
    public int? Riesgo { get; set; }
    public int? DiasSemana { get; set; }
    public int? TipoTrabajador { get; set; }
    public int? TipoSalario { get; set; }
    public string? Umf { get; set; }
    public string? Estatus { get; set; }
    public DateTime? FechaBaja { get; set; }
    public string? Notas { get; set; }
    public string? CodigoNomina { get; set; }
}

/// <summary>
/// Unlike ExpedienteDto, Activo, SolDx, the Sinc flags and the counters below are non-nullable, so
/// an unset value reads as false or 0, never null.
/// </summary>
public sealed class ExpedienteFila
{
    public int Id { get; set; }
    public string? Origen { get; set; }
    public string? Codigo { get; set; }
    public string? Institucion { get; set; }
    public string? NombreCompleto { get; set; }
    public string? Curp { get; set; }
    public string? Nss { get; set; }
    public string? Rfc { get; set; }
    public string? Puesto { get; set; }
    public string? Departamento { get; set; }
    public string? Periodicidad { get; set; }
    public DateTime? FechaIngreso { get; set; }
    public DateTime? FechaBaja { get; set; }
    public DateTime? FechaAlta { get; set; }
    public string? UsuarioAlta { get; set; }
    public bool Activo { get; set; }
    public int? CentroId { get; set; }
    public string? Centro { get; set; }
    public string? NombreCentro { get; set; }
    public int? TurnoId { get; set; }
    public string? NombreTurno { get; set; }
    public string? TurnoGrupo { get; set; }
    public string? Turno { get; set; }
    /// <summary>
    /// TurnoEfectivo reads Turno ?? TurnoCentro, which tests only for null: Turno "A" with
    /// TurnoCentro "B" gives "A", Turno null gives "B", an empty Turno still wins over "B", and
    /// both null gives null.
    /// </summary>
    public string? TurnoCentro { get; set; }
    /// <summary>El turno propio o, sin él, el de su centro.</summary>
    public string? TurnoEfectivo => Turno ?? TurnoCentro;
    public DateTime? FechaSincro { get; set; }
    public int SolDx { get; set; }
    /// <summary>
    /// DocTipos starts as empty text rather than null, so reading it needs no null check.
    /// </summary>
    public string DocTipos { get; set; } = "";
    public bool SincPendiente { get; set; }
    public bool SincAltaReciente { get; set; }
    public int SolicitudesPendientes { get; set; }
    public int CapturasCpq { get; set; }
}

/// <summary>
/// Six bools that all start false, so a new instance reports every flag off until each one is set.
/// </summary>
public sealed class EsquemaExpedientes
{
    public bool Codigo { get; set; }
    public bool Centros { get; set; }
    public bool Turnos { get; set; }
    public bool Sinc { get; set; }
    public bool Solicitudes { get; set; }
    public bool Periodos { get; set; }
}

/// <summary>
/// A positional record whose three values are fixed at construction and compared by value, so two
/// items with equal Clave, Texto and Tono count as one, for example in a HashSet.
/// </summary>
public sealed record PendienteExpediente(string Clave, string Texto, string Tono);
