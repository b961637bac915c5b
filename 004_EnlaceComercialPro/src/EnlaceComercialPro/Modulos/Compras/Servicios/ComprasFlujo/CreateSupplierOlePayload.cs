/*
 * Body of the bridge's supplier registration (POST /api/finanzas/alta-proveedor), written from its caller.
 */
namespace EnlaceSuite.Shared.Contracts.OLEPro;

public sealed class CreateSupplierOlePayload
{
    public string Nombre { get; set; } = "";
    public string? Rfc { get; set; }
    public string? RegimenFiscal { get; set; }
    public string? Cp { get; set; }
}
