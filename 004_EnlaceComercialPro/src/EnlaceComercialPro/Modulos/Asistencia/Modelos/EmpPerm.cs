/*
 * Plain data with no logic; the nullable TurnoId and CentroTrabajoId allow an employee with no
 * shift or no site.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

// Datos mínimos del empleado para saber si checa y en qué sede (favoritos).
public sealed class EmpPerm
{
    public int Id { get; set; }
    public string Nombre { get; set; }
    public string Estatus { get; set; }
    public int? TurnoId { get; set; }
    public int? CentroTrabajoId { get; set; }
}
