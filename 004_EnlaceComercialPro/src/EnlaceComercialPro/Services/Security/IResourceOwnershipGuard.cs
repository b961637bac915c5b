/*
 * Ownership check: from the user's claims, a resource type and a long id, the guard answers Allow,
 * Forbid or NotFound asynchronously.
 */
using System.Security.Claims;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Services.Security
{
    public interface IResourceOwnershipGuard
    {
        Task<OwnershipResult> CheckAsync(ClaimsPrincipal user, ResourceType tipo, long id);
    }

    public enum OwnershipResult
    {
        Allow = 0,
        Forbid = 1,
        NotFound = 2
    }

    public enum ResourceType
    {
        Factura = 0,
        Pago = 1
    }
}
