/*
 * The read-only connection to the source ERP database (SIGMA) that the purchase flow's price steps
 * read. Which database it names is not in the source: compile-only, it answers "" (no source
 * connection), so those steps find nothing to read here.
 */
namespace EnlaceComercialPro.Services;

public static class ConexionSigmaExtensions
{
    public static string GetConexionSigma(this IConnectionStringAccessor accessor) => "";
}
