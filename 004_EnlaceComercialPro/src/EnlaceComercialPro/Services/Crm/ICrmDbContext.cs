/*
 * Abstracts CRM database access: connection settings, opening CRM and second connections, a
 * CRM-availability flag, and schema and bridge-pool checks that report progress through a log
 * callback.
 */
using DbUp;
using DbUp.Engine;
using Microsoft.Data.SqlClient;


namespace EnlaceComercialPro.Services.Crm;

/// <summary>Abstracción de la conexión a la BD del CRM.</summary>
public interface ICrmDbContext
{
    string ConnectionString { get; }
    string DatabaseName { get; }
    System.Data.IDbConnection OpenConnection();
    bool HayConexionCrm { get; }
    System.Data.IDbConnection OpenEcpConnection();
    void CambioSaveChange(string db, int codigo);
    void AsegurarEsquema(Action<string> log);
    void VerificarBridge(EnlaceComercialPro.Services.BridgePoolRegistry pool, Action<string> log);
}
