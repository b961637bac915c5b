/*
 * GetConexionZALSAZO: the name the newer callers use for the company database connection string
 * that IConnectionStringAccessor gives as GetConexionIBC (the SynoBex copies of the same classes
 * call GetConexionIBC in its place). Written from its callers.
 */
namespace EnlaceComercialPro.Services;

public static class ConexionZalsazo
{
    public static string GetConexionZALSAZO(this IConnectionStringAccessor accessor) => accessor.GetConexionIBC();
}
