/*
 * Plain data record for a client: identity, tax and contact fields, city, company type, a blocked
 * flag, and whether a prospect already exists with its id.
 */
namespace EnlaceComercialPro.Services.Crm.HelpDesk.ClientesLorlerel;

public class ClienteBriteVextem
{
    public int BusinessEntityID { get; set; }
    public string Nombre { get; set; } = "";
    public string? RFC { get; set; }
    public string? Email { get; set; }
    public string? Telefono { get; set; }
    public string? Ciudad { get; set; }
    public string? CompanyTypeName { get; set; }
    public bool EstaBloqueado { get; set; }
    public bool YaEsProspecto { get; set; }
    public int? IdProspectoExistente { get; set; }
}
