/*
 * Hands out the current request's tenant connection string by reading
 * ICompanyContext.ConnectionString on every call, so all its checks and sentinel results apply.
 */
namespace EnlaceComercialPro.Services;

/// <summary>
/// Provides a connection string based on current tenant context.
/// </summary>
public class ConnectionStringAccessor : IConnectionStringAccessor
{
    private readonly ICompanyContext _companyContext;

    public ConnectionStringAccessor(ICompanyContext companyContext)
    {
        _companyContext = companyContext;
    }

    public string GetConexionIBC() => _companyContext.ConnectionString;
}
