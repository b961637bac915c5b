/*
 * Plain mutable holders for relay traffic: RelayMensaje is one message, and RelayEstado is a
 * snapshot of phone count, sync and mailbox times, handled count and last error.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed class RelayMensaje
{
    public string Id { get; set; }
    public string De { get; set; }
    public string Texto { get; set; }
    public string Tipo { get; set; }
}
public sealed class RelayEstado
{
    public int Celulares { get; set; }
    public DateTime? UltimaSync { get; set; }
    public DateTime? UltimoBuzon { get; set; }
    public int Atendidos { get; set; }
    public string UltimoError { get; set; }
    public DateTime? UltimoErrorEl { get; set; }
}
