/*
 * Resolves the ADD account of a company (its metadata and content databases) by the company's RFC,
 * written from its callers (ComprasFlujoController.Complementos.cs; Despacho.Sistema also names it). The statement is
 * not in the source: it is compile-only (""), so the lookup does not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro;

public static class AddStoreResolver
{
    public sealed class AddStore
    {
        public string MetaDb { get; set; } = "";
        public string ContentDb { get; set; } = "";
    }

    private const string SqlCuentaPorRfc = "";

    public static Task<AddStore?> GetAddStoreAsync(SqlConnection cn, string rfc) =>
        cn.QueryFirstOrDefaultAsync<AddStore?>(SqlCuentaPorRfc, new { rfc = (rfc ?? "").Trim().ToUpperInvariant() });

    /// <summary>The name Despacho.ResolverAddStoreAsync calls the same lookup by.</summary>
    public static Task<AddStore?> ResolverAsync(SqlConnection cn, string rfc) => GetAddStoreAsync(cn, rfc);
}
