/*
 * The id a signed-in user's documents are checked against, as the sale reprint reads it: the
 * customer the user acts for ("ClienteId" claim, through ClienteClaims). Staff carry none, so the
 * caller's ownership check is skipped for them. Written from its caller.
 */
using System.Security.Claims;

namespace EnlaceComercialPro;

public static class UsuarioClaims
{
    public static long? ObtenerUsuarioId(this ClaimsPrincipal? user) => user.GetClienteId();
}
