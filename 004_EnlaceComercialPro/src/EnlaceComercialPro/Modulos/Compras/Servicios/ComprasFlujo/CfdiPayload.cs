/*
 * The purchase CFDI as the flow registers it (read from the XML by C.ConstruirPayloadCompra).
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal sealed class CfdiPayload
{
    public string Uuid { get; set; } = "";
    public long OperacionId { get; set; }
    public string Udocumento { get; set; } = "";
    public string RfcEmisor { get; set; } = "";
    public string RfcReceptor { get; set; } = "";
    public string Fecha { get; set; } = "";
    public decimal Total { get; set; }
    public string Moneda { get; set; } = "";
    public string Xml { get; set; } = "";
}
