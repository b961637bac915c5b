/*
 * Contract linking a prospect to a client on behalf of a user.
 */
namespace SynoBex.Modulos.Crm.Servicios.Pipeline;

public interface IVinculacionClienteService
{
    Task<VinculoResultado> VincularAsync(int idProspecto, string usuario);
}
