using System.Linq;
using System.Security.Claims;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Valida que el usuario autenticado tenga derecho a consultar los datos de un cliente específico.
///
/// Reglas:
///   - Admin/Gerente/Supervisor → puede consultar cualquier cliente.
///   - Otro rol (Asesor) → forzado a User.CliId. Si requestedClienteId != CliId → Forbid.
///   - Sin claim CliId válido → Forbid.
/// </summary>
public static class ClienteOwnershipValidator
{
    /// <summary>
    /// Devuelve el ClienteId efectivo a usar en queries.
    /// Devuelve null si el user no tiene claim CliId válido.
    /// </summary>
    public static long? CoerceClienteId(ClaimsPrincipal user, long? requestedClienteId)
    {
        if (user is null) return null;

        var isAdminOrGerente = user.IsInRole("Admin") || user.IsInRole("Administrador") || user.IsInRole("Gerente") || user.IsInRole("Supervisor");
        // For these roles a null request passes through as null, so a null result does not always
        // mean a missing claim.
        if (isAdminOrGerente) return requestedClienteId;

        // Cualquier otro rol -> forzar a su propio CliId.
        var cliIdClaim = user.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
        // For any other role the requested id is never consulted. The result is the claim's id, or
        // null when the claim is missing, non-numeric, zero or negative.
        if (!long.TryParse(cliIdClaim, out var userCliId) || userCliId <= 0) return null;

        return userCliId;
    }

    /// <summary>
    /// Variante que devuelve Forbid si el user no tiene claim CliId válido o pide otro cliente.
    /// Uso típico:
    ///   if (ClienteOwnershipValidator.ValidateOrForbid(User, requested, out var effective) is { } forbid) return forbid;
    /// </summary>
    public static IActionResult? ValidateOrForbid(ClaimsPrincipal user, long? requestedClienteId, out long? effectiveClienteId)
    {
        effectiveClienteId = null;
        if (user is null) return new ForbidResult();

        var isAdminOrGerente = user.IsInRole("Admin") || user.IsInRole("Administrador") || user.IsInRole("Gerente") || user.IsInRole("Supervisor");
        if (isAdminOrGerente)
        {
            effectiveClienteId = requestedClienteId;
            return null;
        }

        var cliIdClaim = user.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
        if (!long.TryParse(cliIdClaim, out var userCliId) || userCliId <= 0)
            return new ForbidResult();

        // A null request is not forbidden; it is narrowed to the user's own id.
        if (requestedClienteId.HasValue && requestedClienteId.Value != userCliId)
            return new ForbidResult();

        effectiveClienteId = userCliId;
        return null;
    }
}
