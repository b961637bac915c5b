/*
 * The active company's database for a caller that must know it (ClientesSdkController leaves it
 * out of its search across companies). Written from that caller: the company context names no
 * tenant database of its own, so it is the catalog of the connection string the context gives for
 * the request; none there throws.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services
{
    public static class CompanyContextTenant
    {
        public static string GetRequiredTenant(this ICompanyContext contexto)
        {
            var catalogo = new SqlConnectionStringBuilder(contexto.ConnectionString).InitialCatalog;
            if (string.IsNullOrWhiteSpace(catalogo))
                throw new InvalidOperationException("No hay empresa activa en la solicitud.");
            return catalogo;
        }
    }
}
