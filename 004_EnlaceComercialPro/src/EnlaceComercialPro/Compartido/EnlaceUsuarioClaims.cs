/*
 * The signed-in user's numeric id, read from the NameIdentifier claim the login issues; null when
 * it is missing or not a positive number. Written from its callers.
 */
using System.Globalization;
using System.Security.Claims;

namespace EnlaceComercialPro;

public static class EnlaceUsuarioClaims
{
    public static long? EnlaceUserId(this ClaimsPrincipal? user)
        => long.TryParse(user?.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier)?.Value, NumberStyles.None, CultureInfo.InvariantCulture, out var id) && id > 0
            ? id : null;
}
