/*
 * Minimal clock-in record with no logic. Canal starts as an empty string rather than null, unlike
 * Usuario.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

// Fila mínima de un checado (para suspicaces y cierres).
public sealed class RevRow
{
    public long Id { get; set; }
    public int ExpedienteId { get; set; }
    public DateTime FechaHora { get; set; }
    public string Canal { get; set; } = "";
    public string? Usuario { get; set; }
    public int? CentroTrabajoId { get; set; }
}
