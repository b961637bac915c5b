/*
 * The time-clock steps ImportFitController.Confirmar (ImportFitController.ConfirmarFaltantes.cs) calls, written
 * from those calls: the period's attendance configuration, whether the period still admits an
 * import and the process may operate, the generation of missing attendance below the threshold,
 * the period's recalculation and the approval action. Each runs one statement of NominaRelojSql
 * with the values as parameters, on the caller's connection and transaction.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Nomina;

/// <summary>Acciones del flujo de aprobación de un periodo.</summary>
public enum AccionesAprobacion
{
    NominaCalculada = 1,
}

public static class NominaReloj
{
    /// <summary>Configuración de faltas del periodo (área receptora y umbral); null si no hay.</summary>
    public static Task<dynamic?> GetConfiguracionInternoDictAsync(SqlConnection cn, int idPeriodo, int meses) =>
        cn.QueryFirstOrDefaultAsync<dynamic?>(NominaRelojSql.Configuracion, new { idPeriodo, meses });

    public static async Task<bool> ImportacionPermitidaAsync(SqlConnection cn, int idPeriodo, SqlTransaction? tx) =>
        await cn.ExecuteScalarAsync<int>(NominaRelojSql.NominasGeneradas, new { idPeriodo }, tx) == 0;

    public static async Task<bool> ProcesoPermiteOperarAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo) =>
        await cn.ExecuteScalarAsync<int>(NominaRelojSql.ProcesoPermiteOperar, new { idPeriodo }, tx) != 0;

    /// <summary>Crea las faltas de quien asistió por debajo del umbral (%); devuelve cuántas.</summary>
    public static Task<int> GenerarFaltantesPeriodoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, int idArea, int umbral, int idUsuario) =>
        cn.ExecuteScalarAsync<int>(NominaRelojSql.GenerarFaltantes, new { idPeriodo, idArea, umbral, idUsuario }, tx);

    public static Task RecalcularPeriodoAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, bool completo) =>
        cn.ExecuteAsync(NominaRelojSql.Recalcular, new { idPeriodo, completo }, tx);

    public static Task AccionAprobacionAsync(SqlConnection cn, SqlTransaction tx, int idPeriodo, AccionesAprobacion accion) =>
        cn.ExecuteAsync(NominaRelojSql.AccionAprobacion, new { idPeriodo, accion = (int)accion }, tx);
}

/// <summary>Restricciones de escritura del usuario sobre un periodo y sus personas.</summary>
public static class NominaSeguridadPeriodoService
{
    public static async Task<bool> NominaEscrituraSoloLecturaAsync(SqlConnection cn, int idPeriodo) =>
        await cn.ExecuteScalarAsync<int>(NominaRelojSql.SoloLectura, new { idPeriodo }) != 0;

    public static async Task<bool> PersonasEscrituraPermitidaAsync(SqlConnection cn, int idPeriodo, SqlTransaction? tx) =>
        await cn.ExecuteScalarAsync<int>(NominaRelojSql.PersonasRestringidas, new { idPeriodo }, tx) == 0;
}
