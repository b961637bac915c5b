/*
 * The stamp data of a document that ComprasFlujoController.GuardarTimbreAsync (in the GenerarOrdenes piece) stores,
 * written from that caller: only the fields it reads.
 */
namespace EnlaceComercialPro.Modulos.Compras.Modelos;

public sealed class DatosTimbre
{
    public string? Uuid { get; set; }
    public string? Rfc { get; set; }
    public string? Serie { get; set; }
    public string? Folio { get; set; }
    public string? UsoCfdi { get; set; }
    public string? MetodoPago { get; set; }
    public string? FormaPago { get; set; }
    public string? LugarExp { get; set; }
    public DateTime? FechaCert { get; set; }
    public string? NoCertEmisor { get; set; }
    public string? NoCertSat { get; set; }
    public string? Cert { get; set; }
    public string? Sello { get; set; }
    public string? SelloSat { get; set; }
    public string? SelloCfd { get; set; }
}
