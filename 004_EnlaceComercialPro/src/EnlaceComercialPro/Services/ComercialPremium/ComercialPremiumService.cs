/*
 * Lists customers from the commercial database through Dapper for the ComercialPremium module.
 * Each call builds a connection string from configuration, opens a new connection and runs one
 * parameterized query. Nothing is kept between calls.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using EnlaceComercialPro.Models.ComercialPremium;

namespace EnlaceComercialPro.Services.ComercialPremium;

/// <summary>
/// Servicio principal del módulo ComercialPremium.
/// Conecta a la base SAE_GC (base principal de gestión comercial).
/// Convive con Comercial Star Pro en la misma BD.
/// </summary>
public sealed class ComercialPremiumService : IComercialPremiumService
{
    private readonly IConfiguration _config;

    public ComercialPremiumService(IConfiguration cfg) => _config = cfg;

    private string GetConn()
    {
        string? raw = null;
        // Lookup order is the Contabilidad connection string, then EnlaceDb, then a top-level
        // Contabilidad key. Any exception from the first read is swallowed and treated as not
        // found.
        try { raw = _config.GetConnectionString("Contabilidad"); } catch { }
        if (string.IsNullOrWhiteSpace(raw))
            raw = _config.GetConnectionString("EnlaceDb");
        if (string.IsNullOrWhiteSpace(raw))
            raw = _config["Contabilidad"];

        // The local default applies only when all three lookups are empty. InitialCatalog is
        // always overwritten with PremiumInitialCatalog or SAE_GC, so the database named in the
        // configured string is never used.
        return new SqlConnectionStringBuilder(raw ?? "Server=.;Database=SAE_GC;Trusted_Connection=True;")
        {
            // Database principal do Premium (SAE_GC: GC=Gestión Comercial)
            InitialCatalog = _config["ConnectionStrings:PremiumInitialCatalog"] ?? "SAE_GC",
            TrustServerCertificate = true
        }.ConnectionString;
    }

    public async Task<IEnumerable<PremiumClienteDto>> ListarClientesAsync(string q)
    {
        await using var conn = new SqlConnection(GetConn());

        // En GC os clientes estão em tblCatCliente (NÃO em tblCliente que é do E5)
        // Columnas validadas por snapshot: IdCliente, RazonSocial, NombreComercial,
        //                                  RFC, CodigoCliente, Email, EsProspecto
        const string sql = @"
SELECT
    c.IdCliente,
    c.CodigoCliente,
    c.RazonSocial,
    ISNULL(c.NombreComercial, '') AS NombreComercial,
    ISNULL(c.RFC, '')             AS RFC,
    ISNULL(c.Email, '')           AS Email,
    ISNULL(c.EsProspecto, 0)      AS EsProspecto
FROM tblCatCliente c
WHERE (@q = '' OR c.RazonSocial LIKE '%' + @q + '%'
               OR c.CodigoCliente LIKE '%' + @q + '%'
               OR c.RFC LIKE '%' + @q + '%')
ORDER BY c.RazonSocial;";
        // An empty q returns every customer ordered by RazonSocial. Otherwise a row matches when q
        // appears in the name, code or RFC; for example, q = "ABC" matches code "XABC1".
        return await conn.QueryAsync<PremiumClienteDto>(sql, new { q });
    }
}
