using System.Data;
using EnlaceComercialPro.Services.Security;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm;

/// <summary>
/// Implementación de <see cref="ICrmDbContext"/> que reutiliza la conexión base
/// (<c>ConexionZALSAZO</c>) cambiando <c>Initial Catalog</c> a la BD CRM dedicada.
///
/// Decisiones:
///  • NO crea una nueva connection string en appsettings — el CRM comparte credenciales con el portal.
///  • La BD CRM se ejecuta en el mismo SQL Server que el resto del ERP.
///  • Si la BD CRM no existe, el bootstrapper <see cref="CrmDbBootstrap"/> la crea y aplica scripts.
///  • Config key <c>AppSettings:CrmDatabaseName</c> permite override (default <c>EnlaceCRM</c>).
/// </summary>
public class CrmDbContext : ICrmDbContext
{
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    private readonly Lazy<string> _connString;

    public CrmDbContext(Microsoft.Extensions.Configuration.IConfiguration config)
    {
        _config = config;
        // The string is built once, on first access. If building throws, Lazy caches that
        // exception, so every later access throws the same error without retrying.
        _connString = new Lazy<string>(BuildConnectionString);
    }

    public string ConnectionString => _connString.Value;

    /// <summary>
    /// This is read from config on each call, but ConnectionString keeps the catalog fixed at first
    /// build.
    /// </summary>
    public string DatabaseName =>
        _config["AppSettings:CrmDatabaseName"] ?? "EnlaceCRM";

    /// <summary>
    /// The caller owns the returned open connection and must dispose it.
    /// </summary>
    public IDbConnection OpenConnection()
    {
        var c = new SqlConnection(ConnectionString);
        c.Open();
        return c;
    }

    private string BuildConnectionString()
    {
        string baseConn = SecureConfigService.Decrypt(_config.GetConnectionString("ConexionZALSAZO") ?? "");
        if (string.IsNullOrWhiteSpace(baseConn))
            throw new InvalidOperationException(
                "ConexionZALSAZO no configurada — el módulo CRM requiere una BD accesible.");

        // Credentials and server come from the base connection; only the catalog is replaced.
        var sb = new SqlConnectionStringBuilder(baseConn) { InitialCatalog = DatabaseName };
        return sb.ConnectionString;
    }
}
