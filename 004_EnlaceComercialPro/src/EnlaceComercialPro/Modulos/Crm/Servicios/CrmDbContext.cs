/*
 * Supplies CRM SQL Server connections from configuration, passing the stored
 * Sql:CrmConnectionString value through CryptoService.DescifrarSecretoInstancia. ConnectionString
 * and OpenConnection point that string at the CRM database, while OpenEcpConnection keeps its
 * original catalog.
 */
using System.Data;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// Holds SQL connection and resolves CRM database name.
/// </summary>
public class CrmDbContext : ICrmDbContext
{
    private readonly IConfiguration _config;
    public CrmDbContext(IConfiguration config) { _config = config; }
    public string DatabaseName { get { return _config["Sql:CrmDatabase"] ?? "EnlaceComercialPro"; } }

    public string ConnectionString
    {
        get
        {
            string raw = DescifrarConn();
            if (string.IsNullOrWhiteSpace(raw))
                throw new InvalidOperationException("No hay Sql:CrmConnectionString configurada.");
            // The builder replaces any Initial Catalog in the stored string with DatabaseName,
            // which is "EnlaceComercialPro" when Sql:CrmDatabase is unset.
            return new SqlConnectionStringBuilder(raw) { InitialCatalog = DatabaseName }.ConnectionString;
        }
    }
    /// <summary>
    /// Returns false instead of throwing when the setting is missing or yields blank text.
    /// </summary>
    public bool HayConexionCrm { get { return !string.IsNullOrWhiteSpace(DescifrarConn()); } }

    public System.Data.IDbConnection OpenConnection()
    {
        var cn = new Microsoft.Data.SqlClient.SqlConnection(ConnectionString);
        // The caller owns the opened connection and must dispose it.
        cn.Open();
        return cn;
    }

    /// <summary>Abre la cadena configurada tal cual, sin cambiar el catálogo inicial.</summary>
    public IDbConnection OpenEcpConnection()
    {
        string conn = DescifrarConn();
        if (string.IsNullOrWhiteSpace(conn)) throw new InvalidOperationException("No hay Sql:ConnectionString (EnlacePro_Instance_DB) configurada.");
        var cn = new Microsoft.Data.SqlClient.SqlConnection(conn);
        cn.Open();
        return cn;
    }

    private string DescifrarConn()
    {
        return SecureConfigService.Decrypt(_config["Sql:CrmConnectionString"] ?? "");
    }

    /// <summary>Un cambio guardado (codigo = catalogo) deja sin cache la base de datos.</summary>
    public void CambioSaveChange(string db, int codigo) => CrmCache.InvalidarBaseDatos(db);

    public void AsegurarEsquema(Action<string> log)
    {
        if (!HayConexionCrm) { log("[CRM] Sin Sql:CrmConnectionString: se omite el esquema."); return; }
        CrmMigrationService.Aplicar(this, log);
    }

    public void VerificarBridge(BridgePoolRegistry pool, Action<string> log)
    {
        var ep = pool.GetDefault();
        log(ep == null ? "[CRM] Sin bridge registrado." : "[CRM] Bridge " + ep.EmpresaId + " en " + ep.BaseUrl + (ep.IsHealthy ? "" : " (sin respuesta)"));
    }
}
