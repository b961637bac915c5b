/*
 * Clears the commercial configuration tables inside a transaction the caller opens and commits.
 * ConfigReferenciasAsync runs first on the same transaction, then the tables are emptied in array
 * order, so a failure can be rolled back as a whole.
 */
using System.Data;
using System.Threading.Tasks;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

/// <summary>Reseteo atómico de la config comercial (ecommerce_comercialpro).</summary>
public static class ConfiguracionCrmDatos
{
    /// <summary>Tablas de la config CRM. Nunca datos del negocio (ventas, stock).</summary>
    public static readonly string[] TablasReseteo =
    {
        "crm_Productos_Expansion", "Productos_Precios", "ListasPrecios",
        "Estatus", "Colonias", "Vendedores", "LimitesCredito",
        "Productos", "Productos_Informacion",
    };

    public static async Task ResetearAsync(IDbConnection db, IDbTransaction tx)
    {
        await db.ConfigReferenciasAsync(tx);
        // Missing tables are skipped by the OBJECT_ID check; names come only from the fixed array
        // above.
        foreach (var t in TablasReseteo)
            await db.ExecuteAsync($"IF OBJECT_ID(N'dbo.{t}', N'U') IS NOT NULL DELETE FROM dbo.{t};", transaction: tx);
    }
}
