/*
 * Builds a driver's pay settlement against SQL Server through Dapper. Read queries list trips not
 * yet in any settlement, approved reimbursable expenses and earlier negative paid settlements that
 * can still be applied. A write runs inside one transaction: take the per-driver lock, re-read and
 * lock the candidates, insert the header and its lines, then stamp trips, expenses and balances
 * with the new Id. The "Sellar" methods return row counts, so the caller can see when a row was
 * already taken. Marking a settlement paid closes its delivered trips, and releasing a draft
 * clears every stamp that points to it.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

// Liquidaciones a operador: pestaña nueva ("Liquidaciones") con la billetera sin tocar. Regla del
// PO: «no solo mostrar saldo, aplicarlo»: al pagar, lo que se le debe (viajes de sueldo aún no pagados + gastos reportados del
// operador) MENOS lo que él debe = NETO; el neto se manda revisar y al marcarse "Pagada" los viajes incluidos quedan Liquidado
// (ya no cuentan para el próximo corte). Cada concepto escribe LiquidacionId en su línea: así, si una liquidación queda pagada
// de menos, los pendientes restantes son EXACTAMENTE los que quedaron afuera. Contrato DB: Script0087.
public static class TmsLiquidacionDatos
{
    #region Viajes pendientes — solo sueldo (proyectados y cancelados NO aparecen; ya Liquidados tampoco)
    #endregion
    /// <summary>
    /// Trips count when they are not deleted, not stamped, and neither Proyectado nor Cancelado; a
    /// trip without Fecha is dated by its CreatedAt day, and a null bound leaves that side open.
    /// The two subqueries share every filter except approval, so each expense is in exactly one of
    /// them: 5000 approved plus 1200 unapproved gives GastosComprobados 5000 and GastosPorAprobar
    /// 1200.
    /// </summary>
    private const string SqlViajesPendientes = @"
SELECT v.Id AS ViajeId, v.Folio, v.Fecha,
       (ISNULL(v.Origen,'') + N' → ' + ISNULL(v.Destino,'')) AS Ruta,
       v.Cliente, v.Estado, ISNULL(v.ProyOperador,0) AS ProyOperador, v.MontoCobrado, v.PagoOperadorPct,
       -- [1.4.350 TMS] Solo se reembolsa lo COMPROBADO: conciliado con un CFDI o aprobado (Script0087). Antes bastaba con que
       -- el chofer lo mandara por WhatsApp («diésel 5000» ×10 = $50,000). El concepto Operador (sueldo) nunca es reembolso.
       -- [1.4.369 TMS] Solo los gastos que pagó ESTE operador (OperadorId; los anteriores al 1.4.369 = operador del viaje) y
       -- aún no reembolsados (LiquidacionId por gasto): con un relevo, cada operador cobra lo que él pagó.
       ISNULL((SELECT SUM(g.Importe) FROM dbo.ECP_TMS_GastoReal g
                WHERE g.ViajeId = v.Id AND g.DeletedAt IS NULL AND g.Importe > 0 AND (g.Origen LIKE 'WhatsApp%' OR g.Origen = 'App')
                  AND (ISNULL(g.Conciliado,0) = 1 OR ISNULL(g.Aprobado,0) = 1)
                  AND COALESCE(g.OperadorId, v.OperadorId) = @op AND ISNULL(g.LiquidacionId,0) = 0
                  AND ISNULL(g.Concepto,'') <> N'Operador'), 0) AS GastosComprobados,
       ISNULL((SELECT SUM(g.Importe) FROM dbo.ECP_TMS_GastoReal g
                WHERE g.ViajeId = v.Id AND g.DeletedAt IS NULL AND g.Importe > 0 AND (g.Origen LIKE 'WhatsApp%' OR g.Origen = 'App')
                  AND ISNULL(g.Conciliado,0) = 0 AND ISNULL(g.Aprobado,0) = 0
                  AND COALESCE(g.OperadorId, v.OperadorId) = @op AND ISNULL(g.LiquidacionId,0) = 0
                  AND ISNULL(g.Concepto,'') <> N'Operador'), 0) AS GastosPorAprobar
FROM dbo.ECP_TMS_Viaje v
WHERE v.DeletedAt IS NULL AND v.OperadorId = @op AND ISNULL(v.LiquidacionId,0) = 0
  AND ISNULL(v.Estado,'') NOT IN ('Proyectado','Cancelado')   -- [1.4.313 TMS] un cancelado no se paga
  AND (@ini IS NULL OR ISNULL(v.Fecha, CAST(v.CreatedAt AS date)) >= @ini)
  AND (@fin IS NULL OR ISNULL(v.Fecha, CAST(v.CreatedAt AS date)) <= @fin)";

    #region Gastos reembolsables del operador (de sus viajes o sin viaje, ViajeId=0), comprobados y aún sin liquidar
    #endregion
    /// <summary>
    /// The LEFT JOIN keeps trip-less expenses (ViajeId 0, v null); for those, COALESCE falls back
    /// only to g.OperadorId, so a row with neither id set never matches. Suelto is 1 when there is
    /// no trip, the trip belongs to another driver, or the trip is already stamped. Unlike the trip
    /// query, this one excludes only Cancelado trips.
    /// </summary>
    private const string SqlGastosReembolsables = @"
SELECT g.Id, g.ViajeId, g.Fecha, g.Concepto, g.Descripcion, g.Importe, g.Conciliado, g.Aprobado, u.PlacaVM AS UnidadPlaca,
       CASE WHEN g.ViajeId = 0 THEN N'Gasto de unidad (sin viaje)' ELSE ISNULL(v.Origen,'') + N' → ' + ISNULL(v.Destino,'') END AS Ruta,
       CAST(CASE WHEN g.ViajeId = 0 OR ISNULL(v.OperadorId,0) <> @op OR ISNULL(v.LiquidacionId,0) <> 0 THEN 1 ELSE 0 END AS bit) AS Suelto
  FROM dbo.ECP_TMS_GastoReal g
  LEFT JOIN dbo.ECP_TMS_Viaje v ON v.Id = g.ViajeId
  LEFT JOIN dbo.ECP_TMS_Unidad u ON u.Id = g.UnidadId
 WHERE g.DeletedAt IS NULL AND ISNULL(g.LiquidacionId,0) = 0 AND g.Importe > 0 AND (g.Origen LIKE 'WhatsApp%' OR g.Origen = 'App')
   AND (ISNULL(g.Conciliado,0) = 1 OR ISNULL(g.Aprobado,0) = 1) AND ISNULL(g.Concepto,'') <> N'Operador'
   AND COALESCE(g.OperadorId, v.OperadorId) = @op
   AND (g.ViajeId = 0 OR (v.Id IS NOT NULL AND v.DeletedAt IS NULL AND ISNULL(v.Estado,'') <> 'Cancelado'))";

    #region Saldos a favor pendientes: liquidaciones pagadas con total negativo que nunca se aplicaron a otro corte
    #endregion
    /// <summary>
    /// A paid settlement with a negative TotalPagar means the driver is still owed money;
    /// SaldoAplicadoEnId stays null until a later settlement consumes it.
    /// </summary>
    private const string SqlSaldosAFavor = @"
SELECT Id, TotalPagar FROM dbo.ECP_TMS_LiquidacionOperador
 WHERE OperadorId = @op AND Estado = 'Pagada' AND TotalPagar < 0 AND SaldoAplicadoEnId IS NULL AND DeletedAt IS NULL";

    /// <summary>
    /// Runs the reimbursable query without a trip filter, so it returns every qualifying expense of
    /// the driver.
    /// </summary>
    public static async Task<List<TmsLiqGasto>> GastosSueltosAsync(IDbConnection db, int operadorId)
        => (await db.QueryAsync<TmsLiqGasto>(SqlGastosReembolsables, new { op = operadorId })).ToList();

    /// <summary>
    /// Lists the expenses stamped with this settlement, oldest first, with no filter on expense
    /// state.
    /// </summary>
    public static async Task<List<TmsLiqGasto>> GastosDeLiquidacionAsync(IDbConnection db, int liquidacionId)
        => (await db.QueryAsync<TmsLiqGasto>(@"SELECT Id,ViajeId,Fecha,Concepto,Descripcion,Importe,Conciliado,Aprobado FROM dbo.ECP_TMS_GastoReal WHERE LiquidacionId=@id ORDER BY Fecha",new{id=liquidacionId}))?.ToList()??[];

    #region utilidades
    #endregion
    /// <summary>
    /// Returns the lowest-Id configuration row, or null when the table is empty; tx is optional so
    /// it also works outside a transaction.
    /// </summary>
    public static Task<TmsConfig?> ConfigPagoAsync(IDbConnection db, IDbTransaction? tx)
        => db.QueryFirstOrDefaultAsync<TmsConfig>("SELECT TOP 1 * FROM dbo.ECP_TMS_Config ORDER BY Id", transaction: tx);

    #region Lista y detalle
    #endregion
    /// <summary>
    /// Pass null for ini or fin to leave that side of the period open.
    /// </summary>
    public static async Task<List<TmsLiqViajePendiente>> ViajesPendientesAsync(IDbConnection db, int operadorId, DateTime? ini, DateTime? fin)
        => (await db.QueryAsync<TmsLiqViajePendiente>(SqlViajesPendientes, new { op = operadorId, ini, fin })).ToList();

    // Saldo a FAVOR que el operador tiene (TotalPagar<0) y nadie se lo ha aplicado todavía.
    public static async Task<List<TmsLiquidacion>> SaldosPendientesAsync(IDbConnection db, int operadorId)
        => (await db.QueryAsync<TmsLiquidacion>(SqlSaldosAFavor, new { op = operadorId })).ToList();

    /// <summary>
    /// Lists non-deleted settlement headers, newest Id first.
    /// </summary>
    public static async Task<List<TmsLiquidacion>> ListarAsync(IDbConnection db, int? operadorId, string? estado)
    {
        // An operadorId of null or 0 or less, or a blank estado, adds no filter, so that criterion
        // matches all rows.
        var filtros = " WHERE DeletedAt IS NULL"
            + (operadorId.HasValue && operadorId.Value > 0 ? " AND OperadorId = @operadorId" : "")
            + (string.IsNullOrWhiteSpace(estado) ? "" : " AND Estado = @estado");
        var sql = "SELECT * FROM dbo.ECP_TMS_LiquidacionOperador" + filtros + " ORDER BY Id DESC";
        return (await db.QueryAsync<TmsLiquidacion>(sql, new { operadorId, estado })).ToList();
    }

    /// <summary>
    /// Reads by Id only, so a soft-deleted header is returned too; null when the Id does not exist.
    /// </summary>
    public static async Task<TmsLiquidacion?> CabeceraAsync(IDbConnection db, int id)
        => await db.QueryFirstOrDefaultAsync<TmsLiquidacion>("SELECT * FROM dbo.ECP_TMS_LiquidacionOperador WHERE Id=@id",new{id});

    /// <summary>
    /// Lines are one per included trip, ordered by trip date.
    /// </summary>
    public static async Task<List<TmsLiquidacionDetalle>> DetalleAsync(IDbConnection db, int id)
        => (await db.QueryAsync<TmsLiquidacionDetalle>("SELECT * FROM dbo.ECP_TMS_LiquidacionOperadorDetalle WHERE LiquidacionId=@id ORDER BY Fecha",new{id}))?.ToList()??[];

    // Candado de aplicación por operador dentro de la transacción: dos cortes del mismo operador no se arman a la vez.
    public static Task<int> CandadoOperadorAsync(IDbConnection db, IDbTransaction? tx, int operadorId)
        => db.ExecuteScalarAsync<int>(@"DECLARE @r int;
EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = 15000;
SELECT @r;", new { res = $"ECP_TMS_LiquidacionOperador_Operador_{operadorId}" }, tx);

    #region Mutaciones
    #endregion
    /// <summary>
    /// An unknown driver yields an empty string rather than null.
    /// </summary>
    public static async Task<string> NombreOperadorAsync(IDbConnection db, IDbTransaction? tx, int operadorId)
    {
        // Sin "Nombre corto" → nombre real (PO).
        return await db.ExecuteScalarAsync<string>("SELECT COALESCE(NULLIF(NombreCorto,''), Nombre) FROM dbo.ECP_TMS_Operador WHERE Id=@id", new { id = operadorId }, tx) ?? "";
    }

    // Viajes marcados del operador que siguen sin incluir, validados dentro de la transacción que luego inserta y sella.
    public static async Task<List<TmsLiqViajePendiente>> ViajesParaLiquidarAsync(IDbConnection db, IDbTransaction tx, int operadorId, int[] ids, DateTime? ini, DateTime? fin)
        => (await db.QueryAsync<TmsLiqViajePendiente>(SqlViajesPendientes + @"
  AND v.Id IN @ids", new { op = operadorId, ids, ini, fin }, tx)).ToList();

    // Gastos reembolsables de este operador en los viajes elegidos, más los que no tienen viaje.
    public static async Task<List<TmsLiqGasto>> GastosParaReembolsarAsync(IDbConnection db, IDbTransaction tx,
                                                                                       int operadorId, int[] viajeIds)
        => (await db.QueryAsync<TmsLiqGasto>(SqlGastosReembolsables + @"
   AND (g.ViajeId = 0 OR g.ViajeId IN @vids)",
                                                               new { op = operadorId, vids = viajeIds.Length == 0 ? new[] { -1 } : viajeIds }, tx)).ToList();

    /// <summary>
    /// Same filter as SqlSaldosAFavor, but UPDLOCK holds the rows until the transaction ends, so a
    /// concurrent settlement cannot apply the same balance.
    /// </summary>
    public static async Task<List<TmsLiquidacion>> SaldosPendientesBloqueadosAsync(IDbConnection db, IDbTransaction tx, int operadorId)
        => (await db.QueryAsync<TmsLiquidacion>(@"SELECT * FROM dbo.ECP_TMS_LiquidacionOperador WITH (UPDLOCK, ROWLOCK) WHERE OperadorId = @op AND Estado = 'Pagada' AND TotalPagar < 0 AND SaldoAplicadoEnId IS NULL AND DeletedAt IS NULL", new { op = operadorId }, tx)).ToList();

    public static Task<int> InsertarCabeceraAsync(IDbConnection db, IDbTransaction tx, object p)
        => db.ExecuteScalarAsync<int>("INSERT INTO dbo.ECP_TMS_LiquidacionOperador (OperadorId,Folio,PeriodoInicio,PeriodoFin,Notas,CreatedBy,CreatedAt,Estado,Total,NetoAPagar,TotalPagar,Confirmada) OUTPUT INSERTED.Id VALUES (@OperadorId,'',@ini,@fin,@n,@u,@t,'Borrador',@tot,@net,@tot,0)", p, tx);

    /// <summary>
    /// The model's Pago is stored in the PagoOperador column, so the line keeps the amount computed
    /// when it was built.
    /// </summary>
    public static Task InsertarDetalleAsync(IDbConnection db, IDbTransaction tx, int liqId, TmsLiqViajePendiente v)
        => db.ExecuteAsync("INSERT INTO dbo.ECP_TMS_LiquidacionOperadorDetalle (LiquidacionId,ViajeId,Folio,Fecha,Ruta,PagoOperador,GastosComprobados,BasePago) VALUES (@LiquidacionId,@ViajeId,@Folio,@Fecha,@Ruta,@PagoOperador,@GastosComprobados,@BasePago)", new { LiquidacionId = liqId, v.ViajeId, v.Folio, v.Fecha, v.Ruta, PagoOperador = v.Pago, v.GastosComprobados, v.BasePago }, tx);

    /// <summary>
    /// Stamps only balances that are unapplied and not deleted; a count below ids.Length means
    /// another settlement already took some.
    /// </summary>
    public static Task<int> SellarSaldoAplicadoAsync(IDbConnection db, IDbTransaction tx, int liqId, int[] ids)
        => db.ExecuteAsync("UPDATE dbo.ECP_TMS_LiquidacionOperador SET SaldoAplicadoEnId = @liq WHERE Id IN @ids AND DeletedAt IS NULL AND SaldoAplicadoEnId IS NULL", new { liq = liqId, ids }, tx);

    /// <summary>
    /// Only expenses that are still unstamped are stamped, so the returned count shows how many
    /// this settlement actually got.
    /// </summary>
    public static Task<int> SellarGastosAsync(IDbConnection db, IDbTransaction tx, int liqId, int[] gastoIds)
        => db.ExecuteAsync("UPDATE dbo.ECP_TMS_GastoReal SET LiquidacionId = @liq WHERE Id IN @gids AND ISNULL(LiquidacionId,0)=0", new { liq = liqId, gids = gastoIds }, tx);

    /// <summary>
    /// Same guard as for expenses: deleted or already stamped trips are skipped and left out of the
    /// count.
    /// </summary>
    public static Task<int> SellarViajesAsync(IDbConnection db, IDbTransaction tx, int liqId, int[] viajeIds)
        => db.ExecuteAsync("UPDATE dbo.ECP_TMS_Viaje SET LiquidacionId = @liq WHERE Id IN @ids AND ISNULL(LiquidacionId,0)=0 AND DeletedAt IS NULL", new { liq = liqId, ids = viajeIds }, tx);

    /// <summary>
    /// Sets Pagada by Id alone with the server clock for FechaPago; EstadoAsync reads the current
    /// state inside the same transaction.
    /// </summary>
    public static Task<int> MarcarPagadaAsync(IDbConnection db, IDbTransaction tx, int id, string usuario)
        => db.ExecuteAsync("UPDATE dbo.ECP_TMS_LiquidacionOperador SET Estado='Pagada',FechaPago=GETDATE(),PagadoPor=@u WHERE Id=@id", new { id, u = usuario }, tx);

    /// <summary>
    /// Only Entregado or Cerrado trips become Liquidado; a trip in any other state keeps its state
    /// but stays stamped with this settlement.
    /// </summary>
    public static Task CerrarViajesLiquidadosAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteAsync(@"
UPDATE dbo.ECP_TMS_Viaje SET Estado = CASE WHEN Estado IN ('Entregado','Cerrado') THEN 'Liquidado' ELSE Estado END
 WHERE DeletedAt IS NULL AND LiquidacionId = @id", new { id }, tx);

    /// <summary>
    /// Returns null when no header has this Id.
    /// </summary>
    public static Task<string?> EstadoAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteScalarAsync<string?>("SELECT Estado FROM dbo.ECP_TMS_LiquidacionOperador WHERE Id=@id", new { id }, tx);

    /// <summary>
    /// Soft-deletes the header only; the stamps on trips, expenses and balances remain until
    /// LiberarBorradorAsync clears them.
    /// </summary>
    public static Task<int> BajaBorradorAsync(IDbConnection db, IDbTransaction tx, int id)
        => db.ExecuteAsync("UPDATE dbo.ECP_TMS_LiquidacionOperador SET DeletedAt = GETDATE() WHERE Id=@id", new { id }, tx);

    #region Guardar borrador / cancelar borrador: liberan los viajes y gastos pero NO borran la hoja
    #endregion
    /// <summary>
    /// Clears every reference to this settlement so the pending queries, which look for
    /// LiquidacionId 0 or a null SaldoAplicadoEnId, list those rows again. The header and its
    /// detail lines are left as they are.
    /// </summary>
    public static async Task LiberarBorradorAsync(IDbConnection db, IDbTransaction tx, int id)
    {
        await db.ExecuteAsync("UPDATE dbo.ECP_TMS_Viaje SET LiquidacionId = 0 WHERE DeletedAt IS NULL AND LiquidacionId = @id", new { id }, tx);
        await db.ExecuteAsync("UPDATE dbo.ECP_TMS_GastoReal SET LiquidacionId = 0 WHERE DeletedAt IS NULL AND LiquidacionId = @id", new { id }, tx);
        // Account entries are released by LiquidacionId alone, with no DeletedAt condition.
        await db.ExecuteAsync("UPDATE dbo.ECP_TMS_CuentaCorriente SET LiquidacionId = 0 WHERE LiquidacionId = @id", new { id }, tx);
        // Balances consumed by this draft become available to the next settlement again.
        await db.ExecuteAsync("UPDATE dbo.ECP_TMS_LiquidacionOperador SET SaldoAplicadoEnId = NULL WHERE SaldoAplicadoEnId = @id", new { id }, tx);
    }
}
