/*
 * Period guards of the FIT period import (the SynoBex piece of ImportFitController), written from its
 * calls: read-only is the user's write restriction on the period (NominaSeguridadPeriodoService);
 * the test-period check runs ImportFitSql.PeriodoPrueba, whose text is not in the source.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class NominaPeriodoGuard
{
    internal static Task<bool> EsSoloLecturaAsync(SqlConnection cn, int idPeriodo) =>
        NominaSeguridadPeriodoService.NominaEscrituraSoloLecturaAsync(cn, idPeriodo);

    internal static async Task<bool> EsPruebaAsync(SqlConnection cn, int idPeriodo, SqlTransaction? tx) =>
        await cn.ExecuteScalarAsync<int>(ImportFitSql.PeriodoPrueba, new { p = idPeriodo }, tx) != 0;
}
