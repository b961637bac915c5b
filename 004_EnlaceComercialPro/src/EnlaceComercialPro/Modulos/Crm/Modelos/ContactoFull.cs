/*
 * Describes a contact with optional links to a company and a prospect, plus the company name and
 * prospect name carried alongside.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class ContactoFull
{
    public int       IdContacto     { get; set; }
    /// <summary>
    /// Both links are nullable, and nothing here requires either one to be set.
    /// </summary>
    public int?      IdEmpresa      { get; set; }
    public int?      IdProspecto    { get; set; }
    public string    Nombre         { get; set; } = "";
    public string?   Puesto         { get; set; }
    public string?   Correo         { get; set; }
    public string?   Telefono       { get; set; }
    public bool      EsPrincipal    { get; set; }
    public string?   Notas          { get; set; }
    public DateTime  FechaCreacion  { get; set; }
    
    public string?   EmpresaRazon   { get; set; }
    public string?   ProspectoNombre{ get; set; }
}
