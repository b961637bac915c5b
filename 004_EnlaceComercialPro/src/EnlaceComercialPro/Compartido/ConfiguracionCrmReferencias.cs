/*
 * Compile-only stand-in: ConfigReferenciasAsync, which ConfiguracionCrmDatos.ResetearAsync runs on its
 * transaction before it empties the configuration tables, exists nowhere in the source, nor does its
 * SQL. It runs nothing.
 */
using System.Data;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

public static class ConfiguracionCrmReferencias
{
    public static Task ConfigReferenciasAsync(this IDbConnection db, IDbTransaction tx) => Task.CompletedTask;
}
