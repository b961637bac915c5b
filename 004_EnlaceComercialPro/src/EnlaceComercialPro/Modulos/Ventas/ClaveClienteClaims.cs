/*
 * The customer scope of the quotation console: a customer user is held to the ClienteId of their
 * claim, staff keep the id they asked for (none = no scope), as ClienteOwnershipValidator decides.
 */
using System.Security.Claims;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Ventas;

public static class ClaveClienteClaims
{
    public static long? GetClaveClienteOrNull(this ClaimsPrincipal user, long? solicitado = null) =>
        ClienteOwnershipValidator.CoerceClienteId(user, solicitado);
}
