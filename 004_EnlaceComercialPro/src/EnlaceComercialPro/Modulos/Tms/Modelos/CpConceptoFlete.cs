/*
 * A concept of the freight invoice (CpCrearDocReq.Conceptos, CfdiFleteService). Written from its
 * callers.
 */
namespace EnlaceComercialPro.Modulos.Tms.Modelos;

public sealed class CpConceptoFlete
{
    public long ProductoId { get; set; }
    public string Descripcion { get; set; } = "";
    public decimal Importe { get; set; }
}
