/*
 * Names where a resource's owner is recorded and pairs that scope with the parameterized
 * owner-lookup query that ResourceRegistry keys by resource type.
 */
namespace EnlaceComercialPro.Services.Security;

/// <summary>Where a resource's owner lives: a cliente or the empresa tenant.</summary>
public enum OwnershipScope
{
    Cliente,
    /// <summary>
    /// ResourceOwnershipGuard refuses every Tenant-scoped entry, so mapping a type with this scope
    /// yields Forbid.
    /// </summary>
    Tenant,
}

/// <summary>
/// Declarative ownership entry: the SQL fragment + scope describing how a given
/// <see cref="ResourceType"/> maps back to its owner (see <see cref="ResourceRegistry"/>).
/// </summary>
/// <param name="OwnerSql">Parameterized SQL fragment, e.g. the SELECT against the resource's own table.</param>
/// <param name="Scope">Whether the resource is owned by a cliente or by the empresa tenant.</param>
public sealed record OwnershipDef(string OwnerSql, OwnershipScope Scope);
