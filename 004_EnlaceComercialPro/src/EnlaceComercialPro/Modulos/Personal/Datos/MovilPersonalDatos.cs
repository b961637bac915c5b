/*
 * Serves the mobile dashboard with lists of employees, social-security movements still to file and
 * cancelled or replaced receipts. It also loads single employee files for termination or
 * registration. The existence checks report whether the needed tables are present, so callers can
 * test them before the matching list queries. Each list is read in full into a List, and the
 * single-file reads return null when no row matches.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

/// <summary>
/// Consultas del tablero movil: empleados y expedientes, movimientos IMSS pendientes de
/// presentar y recibos cancelados.
/// </summary>
public static class MovilPersonalDatos
{
    public static async Task<bool> TablasExpedientesAsync(IDbConnection db)
    {
        // Returns true only when both Empleados and ExpedientesBaja exist. A null scalar compared
        // with 1 gives false.
        return await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.Empleados','U') IS NULL OR OBJECT_ID('dbo.ExpedientesBaja','U') IS NULL THEN 0 ELSE 1 END") == 1;
    }

    public static async Task<List<EmpleadoTableroMovil>> EmpleadosTableroAsync(IDbConnection db)
    {
        // Rows from the procedure map to EmpleadoTableroMovil properties by column name.
        return (await db.QueryAsync<EmpleadoTableroMovil>(ProcedimientosAlmacenados.TablaEmpleados)).ToList();
    }

    public static async Task<bool> TablaMovimientosImssAsync(IDbConnection db)
    {
        // Same existence test, for MovimientosImss alone.
        return await db.ExecuteScalarAsync<int?>(
            "SELECT CASE WHEN OBJECT_ID('dbo.MovimientosImss','U') IS NULL THEN 0 ELSE 1 END") == 1;
    }

    public static async Task<List<MovimientoPorPresentarMovil>> MovimientosPorPresentarAsync(IDbConnection db)
    {
        return (await db.QueryAsync<MovimientoPorPresentarMovil>(
            ProcedimientosAlmacenados.MovimientosPorPresentarListar)).ToList();
    }

    public static async Task<List<RecibosCanceladosMovil>> RecibosCanceladosAsync(IDbConnection db)
    {
        // ISNULL turns a null status into '', which fails the IN filter, and a null Total becomes
        // 0. Rows sort by cancellation date, then creation date, then payment date, whichever is
        // first non-null, newest first. ReciboId breaks ties.
        var sql = "SELECT r.ReciboId, r.Numero, r.CodigoDocumento, r.Estatus, r.IdFacturama, r.ClienteId,"
          + "       r.Rfc AS RfcReceptor, r.RazonSocial AS Cliente, r.FormaPago, r.FechaCancelacion,"
          + "       r.MotivoCancelacion, r.CreadoEn, r.PdfUrl, CAST(ISNULL(r.Total,0) AS decimal(18,2)) AS Total,"
          + "       (CASE WHEN SUBSTRING(LTRIM(RTRIM(r.Rfc)),4,1) LIKE '[0-9]' THEN N'Moral' ELSE N'Fisica' END) AS RegimenReceptor,"
          + "       CAST('' AS nvarchar(300)) AS Comentario"
          + " FROM dbo.Recibos r WHERE ISNULL(r.Estatus,'') IN (N'Cancelado', N'Sustituido')"
          + " ORDER BY COALESCE(r.FechaCancelacion, r.CreadoEn, r.FechaPago) DESC, r.ReciboId DESC";
        return (await db.QueryAsync<RecibosCanceladosMovil>(sql)).ToList();
    }

    /// <summary>
    /// Returns null when the procedure returns no row for the id.
    /// </summary>
    public static Task<ExpedienteDto?> ExpedienteParaBajaAsync(IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<ExpedienteDto>(
            ProcedimientosAlmacenados.ExpedientesObtenerParaBaja, new { id = id });

    /// <summary>
    /// Same shape as ExpedienteParaBajaAsync, but uses the procedure for registration.
    /// </summary>
    public static Task<ExpedienteDto?> ExpedienteParaAltaImssAsync(IDbConnection db, int id)
        => db.QueryFirstOrDefaultAsync<ExpedienteDto>(
            ProcedimientosAlmacenados.ExpedientesObtenerParaAltaImss, new { id = id });
}
