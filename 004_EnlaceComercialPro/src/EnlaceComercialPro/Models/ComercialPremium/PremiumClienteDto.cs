/*
 * Carries a premium customer's id, code, business name and optional tax fields.
 */
namespace EnlaceComercialPro.Models.ComercialPremium;

public sealed class PremiumClienteDto
{
    public int Id { get; set; }
    public string Codigo { get; set; }
    public string RazonSocial { get; set; }
    public string? Rfc { get; set; }
    public string? RegimenFiscal { get; set; }
    public string? UsoCfdi { get; set; }
}
