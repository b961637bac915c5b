/*
 * ConfigReferenciasAsync, which ConfiguracionCrmDatos runs before emptying the configuration
 * tables. Its statement is not in the source: compile-only stand-in answering "", so the reset
 * stops here with an error and the caller's transaction rolls back.
 */
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

public static class ConfigReferenciasDatos
{
    private const string SqlConfigReferencias = "";

    public static Task ConfigReferenciasAsync(this IDbConnection db, IDbTransaction tx)
        => db.ExecuteAsync(SqlConfigReferencias, transaction: tx);
}
