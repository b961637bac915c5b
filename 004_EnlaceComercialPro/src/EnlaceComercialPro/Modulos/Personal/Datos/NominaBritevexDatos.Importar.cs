/*
 * The members ExpedientesImportarBritevexController calls on NominaBritevexDatos: whether a table
 * exists, the transaction lock that keeps two imports apart (sp_getapplock; negative = not taken),
 * and the payroll codes the HR files already hold (ExpedientesDatos.CodigosNominaAsync).
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Personal.Datos
{
    public static partial class NominaBritevexDatos
    {
        public static async Task<bool> ExisteTablaAsync(IDbConnection db, string tabla, IDbTransaction? tx = null)
            => await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID(@tabla, 'U') IS NULL THEN 0 ELSE 1 END",
                new { tabla }, tx) == 1;

        public static Task<int> CorteLigarNominaAsync(IDbConnection db, IDbTransaction tx, string recurso, int esperaMs)
            => db.ExecuteScalarAsync<int>(
                "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @recurso, @LockMode = 'Exclusive', " +
                "@LockOwner = 'Transaction', @LockTimeout = @esperaMs; SELECT @r;",
                new { recurso, esperaMs }, tx);

        public static Task<IEnumerable<string>> CodigosNominaYaExistentesAsync(IDbConnection db, IDbTransaction tx)
            => ExpedientesDatos.CodigosNominaAsync(db, tx);
    }
}
