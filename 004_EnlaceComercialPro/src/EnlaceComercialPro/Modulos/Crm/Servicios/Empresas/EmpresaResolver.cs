/*
 * Finds a prospect's company by trying, in order, its prior conversion, its source plus entity ID,
 * and its RFC. It returns null if the prospect is missing or nothing matches. One overload opens
 * and disposes its own connection, and the other reuses the caller's.
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

using EnlaceComercialPro.Services.Crm;
using Dapper;
public class EmpresaResolver : IEmpresaResolver
{
    private readonly ICrmDbContext _db;

    public EmpresaResolver(ICrmDbContext db)
    {
        _db = db;
    }
    public async Task<int?> ResolverAsync(int idProspecto)
    {
        using var c = _db.OpenConnection();
        return await ResolverAsync(c, idProspecto);
    }
    public async Task<int?> ResolverAsync(System.Data.IDbConnection c, int idProspecto)
    {
        var p = await c.QueryFirstOrDefaultAsync<ProspectoMinimo>(nsj.dltz(27691), new { id = idProspecto });
        if (p == null) return null;
        // Only a positive conversion ID returns early. A value of 0 or less falls through to the
        // other lookups.
        if (p.IdEmpresaConvertida is int ya && ya > 0) return ya;
        if (p.BusinessEntityID.HasValue && !string.IsNullOrEmpty(p.EmpresaOrigen))
        {
            var porBe = await c.QueryFirstOrDefaultAsync<int?>(nsj.dltz(27692), new
            {
                be = p.BusinessEntityID.Value,
                o = p.EmpresaOrigen
            });
            if (porBe.HasValue) return porBe.Value;
        }
        // The length check runs before trimming, so a padded 13-character value can be queried as
        // 12 characters.
        if (p.RFC is { Length: 12 or 13 } rfc)
        {
            var rfcUp = rfc.Trim().ToUpperInvariant();
            var porRfc = await c.QueryFirstOrDefaultAsync<int?>(nsj.dltz(27693), new
            {
                rfc = rfcUp,
                o = string.IsNullOrEmpty(p.EmpresaOrigen) ? null : p.EmpresaOrigen
            });
            if (porRfc.HasValue) return porRfc.Value;
        }
        return null;
    }
    private sealed class ProspectoMinimo
    {
        public int? IdEmpresaConvertida { get; set; }
        public int? BusinessEntityID { get; set; }
        public string? RFC { get; set; }
        public string? EmpresaOrigen { get; set; }
    }
}
