/*
 * Carries one deleted or corrected clock-in of the day so it can be reviewed, joined with the
 * employee's name, channel, site and the user involved.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

// Una eliminación/corrección del día a revisar.
public sealed class RevDia
{
    public long Id { get; set; }
    public int ExpedienteId { get; set; }
    public string Nombre { get; set; }
    public DateTime FechaHora { get; set; }
    public string Tipo { get; set; }   // "ENTRADA" | "SALIDA"
    public string Canal { get; set; }
    public string? Motivo { get; set; }
    public string Centro { get; set; }
    /// <summary>
    /// Only tells whether a photo exists; the image itself is not carried in this row.
    /// </summary>
    public bool TieneFoto { get; set; }
    public string? Usuario { get; set; }
    public int? CentroTrabajoId { get; set; }
    public string NoPuede { get; set; }
    public string ChecoEn { get; set; }
}
