/*
 * Holds the issuing company's tax details as seven settable string properties; each starts as an
 * empty string, so a new instance has no nulls.
 */
namespace EnlaceComercialPro.Services;

/// <summary>Datos fiscales de la empresa emisora.</summary>
public class EmisorFiscal
{
    public string Nombre { get; set; } = "";
    public string Rfc { get; set; } = "";
    public string RegimenFiscal { get; set; } = "";
    public string Domicilio { get; set; } = "";
    public string Representante { get; set; } = "";
    public string Telefono { get; set; } = "";
    public string Email { get; set; } = "";
}
