/*
 * Justification row covering FechaInicio to FechaFin. Tipo and Estado are free strings that start
 * empty rather than null; nothing in this class restricts them to the listed values.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public sealed partial class JustRow
{
    public int Id { get; set; }
    public int ExpedienteId { get; set; }
    public string Tipo { get; set; } = ""; // FALTA|INCAPACIDAD|VACACIONES|PERMISO_ECONOMICO|CAMBIO_NOMBRE
    public DateTime FechaInicio { get; set; }
    public DateTime FechaFin { get; set; }
    public string Estado { get; set; } = ""; // EN_REVISION|APROBADO|RECHAZADO|CANCELADO
    public int? CentroTrabajoId { get; set; }
}
