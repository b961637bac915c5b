/*
 * One IMSS movement read from a sent constancia (alta, baja, modificación), by NSS. Written from its
 * callers (PrestacionesService, ConciliacionImss, SuaCruce, ReglasMovilPersonal, SincroniaPersonal), and
 * a movement of a downloaded IDSE batch (ConstanciasIdseDb, ExpedientesMovimientosImssController).
 */
namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public sealed class MovimientoConstancia
{
    public string Nss { get; set; } = "";
    public string Tipo { get; set; } = "";
    public DateTime? Fecha { get; set; }
    public decimal? Salario { get; set; }
    public long? Lote { get; set; }
    public DateTime? Recepcion { get; set; }
    public bool Rechazado { get; set; }
    public string? Error { get; set; }
    public string? ErrorImss { get; set; }
    public string? Nombre { get; set; }
    public string? CausaBaja { get; set; }
    public int LoteId { get; set; }
    public string? Folio { get; set; }
    public string? Umf { get; set; }
    public string? TipoSalario { get; set; }
    public string? TipoTrabajador { get; set; }
    public string? DatoImss { get; set; }
}
