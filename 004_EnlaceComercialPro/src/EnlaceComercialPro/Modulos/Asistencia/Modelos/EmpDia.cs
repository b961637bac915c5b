/*
 * Holds one employee row for the live daily attendance flow, as plain settable properties with no
 * logic.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

// Fila mínima de empleado del día (sólo lo que el flujo en vivo necesita).
public sealed partial class EmpDia
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public string? Puesto { get; set; }
    public int? TurnoId { get; set; }
    public int? CentroTrabajoId { get; set; }
    public string? Centro { get; set; }
}
