/*
 * Flat employee record for payroll close-out, carrying identity numbers, daily wage, shift,
 * status, hire and leave dates and payroll code.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

// Campos del empleado necesarios para el paquete de cierre.
public sealed class EmpCierre
{
    public int Id { get; set; }
    public string NombreCompleto { get; set; }
    public string? Puesto { get; set; }
    public string? Nss { get; set; }
    public string? Curp { get; set; }
    public string? Rfc { get; set; }
    public decimal? SalarioDiario { get; set; }
    public int? TurnoId { get; set; }
    public string Estatus { get; set; }
    public DateTime? FechaIngreso { get; set; }
    /// <summary>
    /// Nullable, so it stays null when no leave date is stored.
    /// </summary>
    public DateTime? FechaBaja { get; set; }
    public string? CodigoNomina { get; set; }
}
