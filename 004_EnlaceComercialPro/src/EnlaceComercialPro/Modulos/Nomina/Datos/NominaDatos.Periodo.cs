/*
 * The period steps ImportFitController.PeriodoCierre (ImportFitController.Restaurar.cs) calls on
 * NominaDatos, joined to the NominaDatos of Asistencia and written from those calls: whether the
 * period stands in a table, its closed marks, removing a period's earlier loads by type, copying a
 * table's rows of the period, updating the period and recording its state. Their statements are
 * not in the source (NominaDatosSql): the tables are named by the hidden table TextosCifrados and
 * the values go as parameters, on the caller's connection and transaction.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

public static partial class NominaDatos
{
    public static async Task<bool> PeriodoExisteEnTablaAsync(IDbConnection cn, string tabla, int idPeriodo, IDbTransaction? tx, int modo) =>
        await cn.ExecuteScalarAsync<int>(NominaDatosSql.PeriodoEnTabla, new { tabla, p = idPeriodo, modo }, tx) != 0;

    public static async Task<bool> PeriodoCerradoAsync(IDbConnection cn, int idPeriodo, int modo) =>
        await cn.ExecuteScalarAsync<int>(NominaDatosSql.PeriodoCerrado, new { p = idPeriodo, modo }) != 0;

    public static async Task<bool> PeriodoSicofiCerradoAsync(IDbConnection cn, int idPeriodo, IDbTransaction? tx, int modo) =>
        await cn.ExecuteScalarAsync<int>(NominaDatosSql.PeriodoSicofiCerrado, new { p = idPeriodo, modo }, tx) != 0;

    public static async Task<bool> PeriodoDisponibleAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, int modo) =>
        await cn.ExecuteScalarAsync<int>(NominaDatosSql.PeriodoDisponible, new { p = idPeriodo, modo }, tx) != 0;

    public static Task<int> EliminarPorTipoAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, int tipo) =>
        cn.ExecuteAsync(NominaDatosSql.EliminarPorTipo, new { p = idPeriodo, tipo }, tx);

    /// <summary>Copia las filas del periodo de la tabla (con sus columnas); devuelve cuántas.</summary>
    public static Task<int> CopiarTablaAsync(IDbConnection cn, IDbTransaction tx, string tabla, IEnumerable<string> columnas, int idPeriodo, int modo) =>
        cn.ExecuteAsync(NominaDatosSql.CopiarTabla, new { tabla, columnas = string.Join(",", columnas), p = idPeriodo, modo }, tx);

    public static Task<int> ActualizarPeriodoAsync(IDbConnection cn, int idPeriodo, IDbTransaction tx, int modo) =>
        cn.ExecuteAsync(NominaDatosSql.ActualizarPeriodo, new { p = idPeriodo, modo }, tx);

    public static Task<int> RegistrarEstadoAsync(IDbConnection cn, IDbTransaction tx, int idPeriodo, int estado) =>
        cn.ExecuteAsync(NominaDatosSql.RegistrarEstado, new { p = idPeriodo, estado }, tx);
}

/// <summary>Compile-only stand-in: the statements of NominaDatos' period steps are not in the source; each answers "".</summary>
internal static class NominaDatosSql
{
    internal static string PeriodoEnTabla => "";
    internal static string PeriodoCerrado => "";
    internal static string PeriodoSicofiCerrado => "";
    internal static string PeriodoDisponible => "";
    internal static string EliminarPorTipo => "";
    internal static string CopiarTabla => "";
    internal static string ActualizarPeriodo => "";
    internal static string RegistrarEstado => "";
}
