namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

/// <summary>
/// Seller titles PipelineRepository.AgentesConCargaAsync looks for in the security views (written from
/// its callers): the business-role text of the catalogue view and the specialty role.
/// </summary>
public static class EcpTitulos
{
    public const string VendedorEnCatalogo = "Vendedor";
    public const string VendedorSpecialty = "Vendedor";
}
