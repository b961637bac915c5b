/*
 * Carries one trip event; only ViajeId is non-nullable, and it reads 0 when left unset.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public class MovilEventoReq
{
    public int ViajeId { get; set; }
    public string? Tipo { get; set; }
    public decimal? Lat { get; set; }
    public decimal? Lng { get; set; }
    public decimal? Precision { get; set; }
    public DateTime? Fecha { get; set; }
}
