/*
 * Contract linking a prospect to a client on behalf of a user.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface IVinculacionClienteService
{
    Task<VinculoResultado> VincularAsync(int idProspecto, string usuario);
}
