/*
 * Get-or-create contract that returns a prospect id, matched by email, by business entity id
 * together with the origin company, or as a renewal lead for an existing company id.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface IProspectoResolverService
{
    Task<int> ObtenerOCrearPorCorreoAsync(string correo, string nombre, string origen);
    Task<int> ObtenerOCrearClientePorBeidAsync(long businessEntityId, string empresaOrigen, string nombre, string correo, string telefono, string origen);
    Task<int> ObtenerOCrearRenovacionAsync(int idEmpresa, string cliente, string telefono, string correo, string rfc, string dueno);
}
