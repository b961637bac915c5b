/*
 * The period steps ImportFitController.Procesar and CalcularFitAsync (ImportFitController.BorrarImportacion.cs)
 * call, written from those calls. The calculated mark and the FIT movements and incidents are the
 * ones PrenominaDatos and MotorPrenominaDatos already handle (WC_Tperiodos.WC_CALCULADO,
 * MovimientoFit, IncidenciaFit); the rest runs the statements of ImportFitSql with the values as
 * parameters, on the caller's connection and transaction.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class NominaProteccion
{
    /// <summary>¿El periodo ya está calculado?</summary>
    public static async Task<bool> BloqueoCalculado(IDbConnection cn, int idPeriodo)
    {
        var periodo = await MotorPrenominaDatos.PeriodoAsync(cn, idPeriodo);
        return periodo != null && Convert.ToInt32(periodo.WC_CALCULADO ?? 0) != 0;
    }

    public static Task<int> DesmarcarCalculadoAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        cn.ExecuteAsync("UPDATE WC_Tperiodos SET WC_CALCULADO = 0 WHERE WC_CALCULADO <> 0 AND IDPERIODO = @p", new { p = idPeriodo }, tx);
}

public static class Libro
{
    /// <summary>¿El periodo está firmado (cerrado en el libro)?</summary>
    public static async Task<bool> PeriodoFirmado(IDbConnection cn, int idPeriodo, IDbTransaction? tx) =>
        await cn.ExecuteScalarAsync<int>(ImportFitSql.PeriodoFirmado, new { p = idPeriodo }, tx) != 0;
}

public static class NominaAsistencia
{
    /// <summary>Asegura el perfil de turno (POLITICA_ASISTENCIA) del periodo; false si no está disponible.</summary>
    public static async Task<bool> AsegurarPoliticaAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        await cn.ExecuteScalarAsync<int>(ImportFitSql.AsegurarPolitica, new { p = idPeriodo }, tx) != 0;

    public static Task<int> VaciarAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        cn.ExecuteAsync(ImportFitSql.VaciarAsistencia, new { p = idPeriodo }, tx);

    /// <summary>¿Quedan filas del periodo en la tabla de asistencia indicada?</summary>
    public static async Task<bool> HayDatosAsync(IDbConnection cn, string tabla, int idPeriodo, IDbTransaction? tx) =>
        await cn.ExecuteScalarAsync<int>(ImportFitSql.HayDatos, new { tabla, p = idPeriodo }, tx) != 0;
}

public static class NominaIntegracion
{
    public static Task<int> VaciarJornadaAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        cn.ExecuteAsync(ImportFitSql.VaciarJornada, new { p = idPeriodo }, tx);

    public static Task<int> BorrarMovimientosAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        PrenominaDatos.BorrarMovimientosAsync(cn, tx, idPeriodo);

    public static Task<int> BorrarIncidenciasAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        PrenominaDatos.BorrarIncidenciasAsync(cn, tx, idPeriodo);

    public static Task<int> BorrarIncidenciasIntegracionAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        cn.ExecuteAsync(ImportFitSql.BorrarIncidenciasIntegracion, new { p = idPeriodo }, tx);

    public static Task<int> BorrarCalendarioIntegracionAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo) =>
        cn.ExecuteAsync(ImportFitSql.BorrarCalendarioIntegracion, new { p = idPeriodo }, tx);
}

public static class NominaParametros
{
    /// <summary>Parámetros (clave, valor) de la importación FIT.</summary>
    public static async Task<List<(string, string)>> ListarAsync(IDbConnection cn) =>
        (await cn.QueryAsync<(string, string)>(ImportFitSql.Parametros)).ToList();
}
