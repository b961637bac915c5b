/*
 * Stateless decision rules that turn a caller's claims and a looked-up owner into an
 * OwnershipResult. IsPrivileged and ClienteIdClaim read the principal; EvaluateCliente combines
 * them with the owner id fetched by ResourceOwnershipGuard, while EvaluateTenant compares empresa
 * names.
 */
using System.Security.Claims;

namespace EnlaceComercialPro.Services.Security;

/// <summary>
/// Pure ownership-decision helpers.
/// </summary>
public static class OwnershipPolicy
{
    /// <summary>True when the principal carries any role that bypasses cliente ownership.</summary>
    public static bool IsPrivileged(ClaimsPrincipal? user) =>
        user is not null && PrivilegedRoles.Any(user.IsInRole);

    /// <summary>Reads the <c>cliente_id</c> claim; null when the principal has none.</summary>
    public static long? ClienteIdClaim(ClaimsPrincipal? user)
    {
        var raw = user?.Claims.FirstOrDefault(c => c.Type == AuthClaimTypes.ClienteId)?.Value;
        // Only a positive integer counts: "42" gives 42, while "0", "-3", "abc" or a missing claim
        // all give null.
        return long.TryParse(raw, out var id) && id > 0 ? id : null;
    }

    /// <summary>
    /// Cliente ownership: privileged ⇒ <see cref="OwnershipResult.Allow"/>;
    /// no cliente claim ⇒ <see cref="OwnershipResult.Forbid"/>; resource not found
    /// (<paramref name="ownerClienteId"/> null) ⇒ <see cref="OwnershipResult.NotFound"/>; cross-cliente ⇒
    /// <see cref="OwnershipResult.Forbid"/>; match ⇒ <see cref="OwnershipResult.Allow"/>.
    /// </summary>
    public static OwnershipResult EvaluateCliente(ClaimsPrincipal? user, long? ownerClienteId)
    {
        if (IsPrivileged(user))
        {
            return OwnershipResult.Allow;
        }

        // A non-privileged caller without a usable cliente id is refused before the owner is
        // examined, so it gets Forbid even for a resource that does not exist.
        var claim = ClienteIdClaim(user);
        if (claim is null)
        {
            return OwnershipResult.Forbid;
        }

        if (ownerClienteId is null)
        {
            return OwnershipResult.NotFound;
        }

        // Example: claim 42 with owner 42 gives Allow; claim 42 with owner 7 gives Forbid.
        return ownerClienteId.Value == claim.Value ? OwnershipResult.Allow : OwnershipResult.Forbid;
    }

    /// <summary>
    /// Tenant scope: a record without an empresa ⇒ <see cref="OwnershipResult.NotFound"/>; no active
    /// empresa ⇒ <see cref="OwnershipResult.Forbid"/>; otherwise a case-insensitive match decides.
    /// </summary>
    public static OwnershipResult EvaluateTenant(string? activeEmpresa, string? recordEmpresaOrigen)
    {
        // The record is checked first, so a record with no empresa reports NotFound even when no
        // empresa is active.
        if (string.IsNullOrWhiteSpace(recordEmpresaOrigen))
        {
            return OwnershipResult.NotFound;
        }

        if (string.IsNullOrWhiteSpace(activeEmpresa))
        {
            return OwnershipResult.Forbid;
        }

        return string.Equals(activeEmpresa, recordEmpresaOrigen, StringComparison.OrdinalIgnoreCase)
            ? OwnershipResult.Allow
            : OwnershipResult.Forbid;
    }

    /// <summary>
    /// Any one of these roles makes IsPrivileged true, which skips every cliente check.
    /// </summary>
    private static readonly string[] PrivilegedRoles =
    {
        RoleConstants.Admin,
        RoleConstants.OwnerAdmin,
        RoleConstants.Operador,
        RoleConstants.EnlaceMigracion,
        RoleConstants.MonitoreoReadOnly,
    };
}
