/*
 * Body of a licence renewal (written from its callers): months to add (12 when absent), the new
 * renewal cost if it changes, and notes.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class RenovarLicenciaReq
{
    public int? MesesExtras { get; set; }
    public decimal? CostoRenovacion { get; set; }
    public string? Notas { get; set; }
}
