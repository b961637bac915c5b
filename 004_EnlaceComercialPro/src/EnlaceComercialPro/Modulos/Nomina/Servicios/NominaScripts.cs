/*
 * The command helper MotorPrenomina's SQL helpers call: a command on the caller's connection,
 * enlisted in the caller's transaction when there is one.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class NominaScripts
{
    internal static SqlCommand Cmd(SqlConnection db, string sql, SqlTransaction? tx) => new(sql, db, tx);
}
