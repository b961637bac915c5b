/*
 * Describes an employee together with the position and radius of their work site and their shift,
 * all as flat settable properties.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public sealed class EmpUbicacion
{
    public int Id { get; set; }
    public string Codigo { get; set; }
    public string Nombre { get; set; }
    public string? Puesto { get; set; }
    public string? Departamento { get; set; }
    public string Estatus { get; set; }
    public int? CentroTrabajoId { get; set; }
    public string Centro { get; set; }
    /// <summary>
    /// Latitud, Longitud and RadioM are nullable, so a site may lack a position or radius, and
    /// readers must handle null.
    /// </summary>
    public decimal? Latitud { get; set; }
    public decimal? Longitud { get; set; }
    public int? RadioM { get; set; }
    public bool SinPrecision { get; set; }
    public int? TurnoId { get; set; }
    public string Turno { get; set; }
}
