/*
 * The names under which ImportFitController.Importar (ImportFitController.ImportarCierre.cs) calls the CPQ send
 * log, joined to the members of EnvioCpqRegistroDatos that do each step: the log's prefix
 * (PrefijoAsync), the employees with logged rows (ConRegistroAsync), their rows (FilasAsync),
 * taking a logged row back out of the period (QuitarAsync) and rewriting the log with this send
 * (ReemplazarAsync).
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Datos
{
    public static partial class EnvioCpqRegistroDatos
    {
        public static Task<string?> ConexionRegistroAsync(SqlConnection cpq, System.Data.IDbTransaction? tx, string conexionEnlace) =>
            PrefijoAsync(cpq, tx, conexionEnlace);

        public static Task<HashSet<int>> EmpleadosConRegistroAsync(SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo, List<int> ids) =>
            ConRegistroAsync(cpq, tx, p, idPeriodo, ids);

        public static Task<List<Fila>> LeerFilasAsync(SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo, List<int> ids) =>
            FilasAsync(cpq, tx, p, idPeriodo, ids);

        public static Task AplicarFilaAsync(SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo, Fila f) =>
            QuitarAsync(cpq, tx, p, idPeriodo, f);

        public static Task RegistrarEnvioAsync(SqlConnection cpq, System.Data.IDbTransaction? tx, string p, int idPeriodo, List<int> ids, List<Fila> nuevas, string usuario) =>
            ReemplazarAsync(cpq, tx, p, idPeriodo, ids, nuevas, usuario);
    }
}
