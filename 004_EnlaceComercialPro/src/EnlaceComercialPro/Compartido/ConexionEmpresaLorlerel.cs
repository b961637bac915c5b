/*
 * The company-connection helpers the Carta Porte actions call: the administrator's enterprise
 * database, or the database of the user's company (idEmpresa / numeroBaseDatos claims). The
 * program keeps one company connection per request (IConnectionStringAccessor.GetConexionIBC:
 * the tenant the request's company resolves to, with its claim and allowed-company checks), so
 * both read it; the user's claims only name the source. Written from their callers.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

public static class ConexionEmpresaLorlerel
{
    public static Task<ConexionEmpresaDb> ConnectLorlerelEnterpriseDbAsync(this IConnectionStringAccessor accessor)
        => Task.FromResult(Describir(accessor.GetConexionIBC(), "empresa"));

    public static Task<ConexionEmpresaDb> ConnectLorlerelForUserDbAsync(this IConnectionStringAccessor accessor,
        string idEmpresa, string numeroBaseDatos)
    {
        var origen = "usuario";
        if (!string.IsNullOrWhiteSpace(idEmpresa)) origen += ":" + idEmpresa.Trim();
        if (!string.IsNullOrWhiteSpace(numeroBaseDatos)) origen += "/" + numeroBaseDatos.Trim();
        return Task.FromResult(Describir(accessor.GetConexionIBC(), origen));
    }

    private static ConexionEmpresaDb Describir(string cs, string origen)
    {
        if (string.IsNullOrWhiteSpace(cs)) throw new InvalidOperationException("No hay conexión de empresa configurada.");
        var b = new SqlConnectionStringBuilder(cs);
        return new ConexionEmpresaDb { ConnectionString = cs, Source = origen, DatasourceName = b.DataSource, DatabaseName = b.InitialCatalog };
    }
}
