/*
 * Builds and opens SQL Server connections from configuration. One uses the configured connection
 * string as it stands. The other keeps that string's server and credentials but swaps in another
 * catalog. Each returns an already-open connection that the caller must dispose. A missing or
 * blank connection string throws before any connection is attempted.
 */
using System.Data;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public sealed class ConexionMaestra : IConexionMaestra
{
    private readonly IConfiguration configuracion;

    public ConexionMaestra(IConfiguration config) { configuracion = config; }

    /// <summary>
    /// The catalog name comes from a configuration key and falls back to a fixed name when that key
    /// is absent.
    /// </summary>
    public IDbConnection AbrirMaestra()
    {
        var b = new SqlConnectionStringBuilder(CadenaConexion())
        {
            InitialCatalog = configuracion[nsj.dltz(11098)] ?? nsj.dltz(11099)
        };
        var cn = new SqlConnection(b.ConnectionString);
        cn.Open();
        return cn;
    }

    public IDbConnection AbrirPrincipal()
    {
        var cn = new SqlConnection(CadenaConexion());
        cn.Open();
        return cn;
    }

    /// <summary>
    /// Lets callers check for a connection string without catching the exception that
    /// CadenaConexion throws.
    /// </summary>
    public bool HayConexion => !string.IsNullOrWhiteSpace(configuracion.GetConnectionString(nsj.dltz(8945)));

    string CadenaConexion()
    {
        // Null becomes an empty string and surrounding whitespace is trimmed, so a whitespace-only
        // value counts as missing.
        var cs = (configuracion.GetConnectionString(nsj.dltz(8945)) ?? "").Trim();
        if (string.IsNullOrWhiteSpace(cs))
            throw new InvalidOperationException(nsj.dltz(18334));
        return cs;
    }
}
