/*
 * Request body for saving a contact. Only Nombre has a default, an empty string, so an omitted
 * name binds as "" rather than null.
 */
namespace EnlaceComercialPro.Modulos.Crm.Modelos;

/// <summary>Alta o edición de un contacto (IdContacto null o 0 = alta).</summary>
public class ContactoReq
{
    public int? IdContacto { get; set; }
    public int? IdEmpresa { get; set; }
    public int? IdProspecto { get; set; }
    public string Nombre { get; set; } = "";
    public string? Cargo { get; set; }
    public string? Email { get; set; }
    public string? TelefonoFijo { get; set; }
    public string? TelefonoMovil { get; set; }
    public string? EnlaceKinetix { get; set; }
    public string? Notas { get; set; }
    /// <summary>
    /// An omitted flag binds as false.
    /// </summary>
    public bool EsPrincipal { get; set; }
}
