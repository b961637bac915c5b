/*
 * Written from its caller (MovimientosImssController.PuedeAdministrar): the roles claim is the
 * standard role claim that User.IsInRole reads.
 */
namespace EnlaceComercialPro.Authorization;

public static class AppClaimTypes
{
    public const string Roles = System.Security.Claims.ClaimTypes.Role;
}
