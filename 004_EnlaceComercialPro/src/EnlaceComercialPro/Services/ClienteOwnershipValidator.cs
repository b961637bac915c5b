/*
 * Decides which client id an endpoint may act on, using the caller's roles and client id claim.
 * Staff roles pass the requested id through unchanged, while every other user is pinned to the id
 * in their own claim. CoerceClienteId silently replaces a mismatching request, whereas
 * ValidateOrForbid refuses it with a ForbidResult. Both share the same role list and claim lookup,
 * so a change to one should be mirrored in the other.
 */
using Microsoft.AspNetCore.Mvc;
using System.Security.Claims;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Helper de validación de ownership para endpoints del portal cliente.
/// 
/// Garantiza que un usuario con rol "cliente" 
/// solo pueda operar sobre SU propio clienteId — nunca sobre el de otro cliente.
/// 
/// Roles operativos (admin / ventas / supervisor / contaduria / operador) conservan
/// acceso completo a cualquier clienteId (caso típico: admin consultando expediente
/// de un cliente específico).
/// </summary>
public static class ClienteOwnershipValidator
{
    /// <summary>
    /// Calcula el ClienteId efectivo a usar en una operación.
    /// - admin/ventas/supervisor/contaduria/operador: devuelve <paramref name="requestedClienteId"/>
    ///   (puede ser null = sin filtro).
    /// - cliente: devuelve SIEMPRE el ClienteId del claim. Si el request trae uno distinto, 
    ///   se ignora silenciosamente (frontend pasó algo random/manipulado).
    /// - usuario sin ClienteId en claim Y sin rol operativo: devuelve null (todas sus queries 
    ///   suelen tener guard interno que devuelve vacío o 403).
    /// </summary>
    public static long? CoerceClienteId(ClaimsPrincipal? user, long? requestedClienteId)
    {
        if (user is null)
            return null;

        // Any one of these five roles counts as staff, and then a null requested id passes through
        // unchanged, meaning no client filter.
        bool esStaff = user.IsInRole("admin") || user.IsInRole("ventas") ||
                       user.IsInRole("supervisor") || user.IsInRole("contaduria") ||
                       user.IsInRole("operador");

        if (esStaff)
            return requestedClienteId;

        // Takes the first claim whose type equals InternalApi.ClaimClienteId with an ordinal,
        // case-sensitive match. A missing, non-numeric, zero or negative value yields null. A
        // client whose claim is 42 and who requests 7 gets 42.
        var claim = user.Claims.FirstOrDefault(c => string.Equals(c.Type, InternalApi.ClaimClienteId, StringComparison.Ordinal))?.Value;
        if (!long.TryParse(claim, out var clienteId) || clienteId <= 0)
            return null;

        return clienteId;
    }

    /// <summary>
    /// Versión que retorna un IActionResult listo si la validación falla con 403.
    /// Úsalo cuando quieras retornar Forbid() directo desde el endpoint.
    /// 
    /// Uso:
    ///   var resp = ClienteOwnershipValidator.ValidateOrForbid(User, req.ClienteId, out long? effective);
    ///   if (resp is not null) return resp;
    ///   // ... usar `effective`
    /// </summary>
    public static IActionResult ValidateOrForbid(ClaimsPrincipal? user, long? requestedClienteId, out long? effectiveClienteId)
    {
        // The out value is set first so that every Forbid path leaves it null.
        effectiveClienteId = null;

        if (user is null)
            return new ForbidResult();

        bool esStaff = user.IsInRole("admin") || user.IsInRole("ventas") ||
                       user.IsInRole("supervisor") || user.IsInRole("contaduria") ||
                       user.IsInRole("operador");

        if (esStaff)
        {
            effectiveClienteId = requestedClienteId;
            // A null return means success: callers test for null and then read effectiveClienteId.
            return null!;
        }

        var claim = user.Claims.FirstOrDefault(c => string.Equals(c.Type, InternalApi.ClaimClienteId, StringComparison.Ordinal))?.Value;
        if (!long.TryParse(claim, out var clienteId) || clienteId <= 0)
            return new ForbidResult();

        // Si el request especificó un clienteId distinto al del claim → Forbid
        if (requestedClienteId is not null && requestedClienteId.Value != clienteId)
            return new ForbidResult();

        effectiveClienteId = clienteId;
        return null!;
    }
}
