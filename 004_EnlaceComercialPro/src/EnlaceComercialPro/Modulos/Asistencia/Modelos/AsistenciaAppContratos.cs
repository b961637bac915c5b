/*
 * Declares the data shapes for the mobile attendance feature, with no logic of their own: an
 * employee row for clock-in, request bodies for a check type or a forgotten check, recorded checks
 * with their display form, and the home screen summary that carries a list of display checks.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public sealed class EmpleadoChecador
{
    public int Id { get; set; }
    public string? NombreCompleto { get; set; }
    public string? Nombre { get; set; }
    public string? ApellidoPaterno { get; set; }
    public string? Estatus { get; set; }
    public int? CentroTrabajoId { get; set; }
    public int? TurnoId { get; set; }
    public string? Centro { get; set; }
}

public sealed class MovilAsistTipoReq
{
    public string? Tipo { get; set; }
}

public sealed class MovilOlvideReq
{
    public string? Tipo { get; set; }
    public DateTime? FechaHora { get; set; }
    public string? Motivo { get; set; }
}

public sealed record EmpleadoInicioApp(
    string Nombre,
    string Estatus,
    string Centro,
    int? TurnoId,
    int? CentroTrabajoId);

public sealed record EmpleadoEnlaceApp(
    string Estatus,
    string Telefono);

public sealed record ChecadaApp(
    string Tipo,
    DateTime FechaHora,
    string Estado);

/// <summary>
/// Unlike ChecadaApp, the moment is held as separate time and date strings, plus a Revision flag.
/// </summary>
public sealed record ChecadaVistaApp(
    string Tipo,
    string Hora,
    string Fecha,
    bool Revision);

public sealed class InicioAsistApp
{
    public EstadoAsistApp Estado { get; init; }
    public string? Nombre { get; init; }
    public string? Planta { get; init; }
    public string? Turno { get; init; }
    /// <summary>
    /// Siguiente and the two lists default to empty values, so a summary built without setting them
    /// never returns null for these members.
    /// </summary>
    public string Siguiente { get; init; } = "";
    public IReadOnlyList<ChecadaVistaApp> Checadas { get; init; } = Array.Empty<ChecadaVistaApp>();
    public IReadOnlyList<string> Funciones { get; init; } = Array.Empty<string>();
    public object? Rostro { get; init; }
}
