/*
 * Answers whether a caller may reach one invoice or payment by id. Privileged callers pass at
 * once; otherwise the type's ResourceRegistry entry supplies the owner query, which runs against
 * the active company's connection, and OwnershipPolicy.EvaluateCliente decides from the returned
 * owner. Every gap or failure ends in Forbid.
 */
using System.Security.Claims;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Security;

/// <summary>
/// Centralizes the ownership check through <see cref="ResourceRegistry"/>. Unknown/unmappable
/// <see cref="ResourceType"/> fails closed (Forbid) rather than falling through to Allow.
/// </summary>
public sealed class ResourceOwnershipGuard : IResourceOwnershipGuard
{
    private readonly ICompanyContext company;
    private readonly Microsoft.Extensions.Logging.ILogger<ResourceOwnershipGuard> logger;

    public ResourceOwnershipGuard(ICompanyContext company, Microsoft.Extensions.Logging.ILogger<ResourceOwnershipGuard> logger)
    {
        this.company = company;
        this.logger = logger;
    }

    /// <inheritdoc />
    public async Task<OwnershipResult> CheckAsync(ClaimsPrincipal user, ResourceType tipo, long id)
    {
        // Returning here skips the database round trip for staff roles.
        if (OwnershipPolicy.IsPrivileged(user))
        {
            return OwnershipResult.Allow;
        }

        if (!ResourceRegistry.Map.TryGetValue(tipo, out var def))
        {
            // Fail closed: a resource type with no ownership mapping must never silently Allow.
            this.logger.LogWarning("[OWNERSHIP] Sin mapeo de ownership para {Tipo}; se deniega por defecto.", tipo);
            return OwnershipResult.Forbid;
        }

        if (def.Scope == OwnershipScope.Tenant)
        {
            // Tenant-scoped resources are not resolved here; fail closed.
            this.logger.LogWarning("[OWNERSHIP] Ambito tenant para {Tipo} aun no soportado; se deniega por defecto.", tipo);
            return OwnershipResult.Forbid;
        }

        long? owner;
        try
        {
            using var cn = new SqlConnection(this.company.ConnectionString);
            // The anonymous object binds id to @Id; a missing row yields null, which
            // EvaluateCliente reports as NotFound for a caller with a cliente claim.
            owner = await cn.ExecuteScalarAsync<long?>(def.OwnerSql, new { id });
        }
        catch (Exception ex)
        {
            this.logger.LogError(ex, "[OWNERSHIP] Error consultando el dueño de {Tipo} #{Id}.", tipo, id);
            // A connection or query error is logged with the exception and treated as a refusal.
            return OwnershipResult.Forbid;
        }

        // Delegate the final branch to OwnershipPolicy.EvaluateCliente (privileged/claim/not-found/match).
        return OwnershipPolicy.EvaluateCliente(user, owner);
    }
}
