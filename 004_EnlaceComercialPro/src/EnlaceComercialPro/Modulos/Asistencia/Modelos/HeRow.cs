/*
 * Overtime row for one employee and date, pairing detected minutes with authorized minutes under a
 * string Estado that starts empty.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public sealed class HeRow
{
    public int ExpedienteId { get; set; }
    public DateTime Fecha { get; set; }
    public string Estado { get; set; } = ""; // PENDIENTE|AUTORIZADA|RECHAZADA
    public int MinutosAutorizados { get; set; }
    public int MinutosDetectados { get; set; }
}
