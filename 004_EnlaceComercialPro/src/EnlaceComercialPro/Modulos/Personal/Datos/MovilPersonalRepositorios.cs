/*
 * The repositories and alert service MovilPersonalServicio names under EnlaceSuite.Shared, written
 * from its calls as joins: the reads stand in MovilPersonalDatos, the sent-certificate movements in
 * PrestacionesDatos.MovimientosAsync, and the alert builders in ReglasMovilPersonal.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using SynoBex.Modulos.Personal.Servicios;

namespace EnlaceSuite.Shared;

/// <summary>
/// The repository classes in this file only forward to MovilPersonalDatos, PrestacionesDatos or
/// ReglasMovilPersonal. They hold no state of their own.
/// </summary>
internal static class EmpleadoRepositorio
{
    public static Task<bool> TieneTablaAsync(IDbConnection db) => MovilPersonalDatos.TablasExpedientesAsync(db);

    public static Task<List<EmpleadoTableroMovil>> ListarAsync(IDbConnection db) => MovilPersonalDatos.EmpleadosTableroAsync(db);
}

internal static class MovimientoRepositorio
{
    /// <summary>
    /// Unlike ListarPorPresentarAsync, this makes no table check before reading.
    /// </summary>
    public static Task<List<MovimientoConstancia>> ListarAsync(IDbConnection db) =>
        EnlaceComercialPro.Modulos.Nomina.Datos.PrestacionesDatos.MovimientosAsync(db);

    /// <summary>Movimientos por presentar; vacío si la base no tiene la tabla de movimientos IMSS.</summary>
    public static async Task<List<MovimientoPorPresentarMovil>> ListarPorPresentarAsync(IDbConnection db) =>
        await MovilPersonalDatos.TablaMovimientosImssAsync(db)
            ? await MovilPersonalDatos.MovimientosPorPresentarAsync(db)
            : new List<MovimientoPorPresentarMovil>();
}

internal static class RecibosCanceladosRepositorio
{
    /// <summary>
    /// Only a user table named dbo.Recibos counts. The result is read as int?, so a null answer
    /// also gives false.
    /// </summary>
    public static async Task<bool> TieneTablaAsync(IDbConnection db) =>
        await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.Recibos','U') IS NULL THEN 0 ELSE 1 END") == 1;

    /// <summary>
    /// This does not check for the table itself. TieneTablaAsync is the separate check for that.
    /// </summary>
    public static Task<List<RecibosCanceladosMovil>> ListarAsync(IDbConnection db) => MovilPersonalDatos.RecibosCanceladosAsync(db);
}

internal static class ExpedienteBajaRepositorio
{
    public static Task<ExpedienteDto?> ObtenerExpedienteAsync(IDbConnection db, int id) => MovilPersonalDatos.ExpedienteParaBajaAsync(db, id);
}

/// <summary>
/// Builds the alerts without touching the database, working only from lists already read.
/// </summary>
internal static class AvisoServicio
{
    /// <summary>
    /// Returns a list that may hold several alerts. The other three builders each return a single
    /// alert or null.
    /// </summary>
    public static List<AvisoTableroMovil> Generar(IEnumerable<EmpleadoTableroMovil> activos, List<MovimientoConstancia> movimientos) =>
        ReglasMovilPersonal.AvisosConstancias(activos, movimientos);

    /// <summary>
    /// Takes the whole employee list, not only the active ones, together with the pending
    /// movements.
    /// </summary>
    public static AvisoTableroMovil? GenerarMovimientosPorPresentar(IEnumerable<EmpleadoTableroMovil> empleados, List<MovimientoPorPresentarMovil> porPresentar) =>
        ReglasMovilPersonal.AvisoPorPresentar(empleados, porPresentar);

    public static AvisoTableroMovil? GenerarVencimientos(IEnumerable<EmpleadoTableroMovil> activos) =>
        ReglasMovilPersonal.AvisoDocumentos(activos);

    /// <summary>
    /// The result rests entirely on the cancelled-receipt list passed in.
    /// </summary>
    public static AvisoTableroMovil? GenerarRecibosCancelados(List<RecibosCanceladosMovil> cancelados) =>
        ReglasMovilPersonal.AvisoCancelados(cancelados);
}
