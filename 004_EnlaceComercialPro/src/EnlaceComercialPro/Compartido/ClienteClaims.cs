/*
 * The customer a signed-in customer user belongs to, read from the "ClienteId" claim the login
 * issues. Written from its callers.
 */
using System.Globalization;
using System.Security.Claims;

namespace EnlaceComercialPro;

public static class ClienteClaims
{
    public static long? GetClienteId(this ClaimsPrincipal? user)
        => long.TryParse(user?.FindFirst(EnlaceComercialPro.Services.InternalApi.ClaimClienteId)?.Value, NumberStyles.None, CultureInfo.InvariantCulture, out var id) && id > 0
            ? id : null;

    public static int? GetClienteIdEntero(this ClaimsPrincipal? user)
        => user.GetClienteId() is long id && id <= int.MaxValue ? (int)id : null;

    // The caller's own customer, or null for a user with no customer claim (staff); the client the
    // request names is checked against it by the caller.
    public static long? ObtenerIdCliente(this ClaimsPrincipal? user) => user.GetClienteId();

    public static long? CustomerIdMaybe(this ClaimsPrincipal? user, long clienteSolicitado)
        => user.GetClienteId();
}
