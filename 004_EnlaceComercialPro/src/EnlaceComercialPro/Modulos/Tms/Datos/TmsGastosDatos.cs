/*
 * Static Dapper helpers that read and write trip expense rows in Tms_GastoReal and look up
 * operators and units, each taking an open IDbConnection from the caller. Reads map columns to
 * TmsGastoReal, TmsOperadorTel and TmsUnidadPlaca by name. Writes send anonymous-object parameters
 * to spTms_ procedures and return either a scalar or an affected-row count. The methods share no
 * state, so they can be called in any order.
 */
using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

public static class TmsGastosDatos
{
    /// <summary>
    /// Returns null when no row has this Id; OperadorId is not selected here, so it stays at its
    /// default on the result.
    /// </summary>
    public static Task<TmsGastoReal?> GastoBasicoAsync(IDbConnection db, int gastoId) =>
        db.QueryFirstOrDefaultAsync<TmsGastoReal>("""
            SELECT Id, ViajeId, Concepto, Descripcion, Importe, Fecha,
                   Origen, ChoferTelefono, AdjuntoUrl,
                   UuidCFDI, RfcEmisor, FolioFiscal,
                   Conciliado, ConciliadoEn, ConciliadoPor,
                   Aprobado, AprobadoPor, AprobadoEn,
                   Notas, RegistradoPor, RegistradoEn
            FROM   Tms_GastoReal WHERE Id=@id
            """, new { id = gastoId });

    // ── Catálogos ─────────────────────────────────────────────────────────────
    public static async Task<List<TmsOperadorTel>> OperadoresConTelefonoAsync(IDbConnection db) =>
        (await db.QueryAsync<TmsOperadorTel>(
            "SELECT Id, Nombre, Telefono FROM Tms_Operador WHERE Activo=1 AND Telefono IS NOT NULL ORDER BY Nombre"))
            .ToList();

    /// <summary>
    /// Uses the same filter as OperadoresConTelefonoAsync but returns only the phone strings,
    /// unordered.
    /// </summary>
    public static Task<IEnumerable<string>> TelefonosOperadoresActivosAsync(IDbConnection db) =>
        db.QueryAsync<string>("SELECT Telefono FROM Tms_Operador WHERE Activo=1 AND Telefono IS NOT NULL");

    /// <summary>
    /// Takes the unit from the operator's most recently registered expense, limited to NumEmpresa
    /// 1. Unit numbers are matched against UnidadCodigo with a case-insensitive collation. Returns
    /// null if the operator has no expense whose code matches a unit.
    /// </summary>
    public static Task<TmsUnidadPlaca?> UltimaUnidadDeOperadorAsync(IDbConnection db, int operadorId) =>
        db.QueryFirstOrDefaultAsync<TmsUnidadPlaca>(
            """
            SELECT TOP 1 u.Id, u.Numero AS Unidad, u.Placa
            FROM Tms_GastoReal g
            INNER JOIN Tms_Unidad u ON u.NumEmpresa=1 AND u.Numero = g.UnidadCodigo COLLATE Latin1_General_CI_AS
            WHERE g.OperadorId = @op
            ORDER BY g.RegistradoEn DESC
            """, new { op = operadorId });

    /// <summary>
    /// Numero is aliased to Unidad so it maps onto TmsUnidadPlaca; inactive units and units without
    /// a plate are excluded.
    /// </summary>
    public static async Task<List<TmsUnidadPlaca>> UnidadesConPlacaAsync(IDbConnection db) =>
        (await db.QueryAsync<TmsUnidadPlaca>(
            "SELECT Id, Numero AS Unidad, Placa FROM Tms_Unidad WHERE NumEmpresa=1 AND Activo=1 AND Placa IS NOT NULL ORDER BY Numero"))
            .ToList();

    /// <summary>
    /// Returns the first column of the first row, or null when the procedure returns no rows.
    /// </summary>
    public static Task<int?> ReasignarUnidadUltimoGastoAsync(IDbConnection db, int operadorId, int unidadId) =>
        db.ExecuteScalarAsync<int?>("spTms_ReasignarUnidadUltimoGasto", new { op = operadorId, u = unidadId });

    /// <summary>
    /// Expenses of this operator that have no trip, newest first; unlike the other reads,
    /// OperadorId is selected.
    /// </summary>
    public static async Task<List<TmsGastoReal>> GastosDeUnidadPendientesAsync(IDbConnection db, int operadorId) =>
        (await db.QueryAsync<TmsGastoReal>(
            """
            SELECT Id, ViajeId, Concepto, Descripcion, Importe, Fecha,
                   Origen, ChoferTelefono, AdjuntoUrl, UuidCFDI, RfcEmisor, FolioFiscal,
                   Conciliado, ConciliadoEn, ConciliadoPor, Aprobado, AprobadoPor, AprobadoEn,
                   Notas, RegistradoPor, RegistradoEn, OperadorId
            FROM   Tms_GastoReal
            WHERE  ViajeId IS NULL AND OperadorId = @op
            ORDER BY RegistradoEn DESC
            """, new { op = operadorId })).ToList();

    /// <summary>
    /// Null means either no such expense or an expense with no trip; the two cases cannot be told
    /// apart.
    /// </summary>
    public static Task<int?> ViajeDeGastoAsync(IDbConnection db, int gastoId) =>
        db.QueryFirstOrDefaultAsync<int?>("SELECT ViajeId FROM Tms_GastoReal WHERE Id=@id", new { id = gastoId });

    /// <summary>
    /// Ordered by expense date, with registration time breaking ties between expenses of the same
    /// Fecha.
    /// </summary>
    public static async Task<List<TmsGastoReal>> GastosDeViajeAsync(IDbConnection db, int viajeId) =>
        (await db.QueryAsync<TmsGastoReal>(
            """
            SELECT Id, ViajeId, Concepto, Descripcion, Importe, Fecha,
                   Origen, ChoferTelefono, AdjuntoUrl,
                   UuidCFDI, RfcEmisor, FolioFiscal,
                   Conciliado, ConciliadoEn, ConciliadoPor,
                   Aprobado, AprobadoPor, AprobadoEn,
                   Notas, RegistradoPor, RegistradoEn
            FROM   Tms_GastoReal
            WHERE  ViajeId=@v ORDER BY Fecha DESC, RegistradoEn DESC
            """, new { v = viajeId })).ToList();

    /// <summary>
    /// Parameter names come from the property names; usuario is sent as Usuario. Null is returned
    /// when nothing comes back.
    /// </summary>
    public static Task<int?> InsertarAsync(IDbConnection db, TmsGastoReal g, string? usuario) =>
        db.ExecuteScalarAsync<int?>("spTms_InsertGastoViaje",
            new
            {
                g.ViajeId, g.Concepto, g.Descripcion, g.Importe, g.Fecha,
                g.Origen, g.ChoferTelefono, g.AdjuntoUrl, g.UuidCFDI, g.RfcEmisor, g.FolioFiscal,
                Conciliado = g.Conciliado,
                g.Notas, Usuario = usuario,
                g.OperadorId, g.UnidadId
            });

    /// <summary>
    /// Values go under the short names id, c, d, f, imp and u; the result is the affected-row
    /// count.
    /// </summary>
    public static Task<int> EditarAsync(IDbConnection db, int gastoId, string concepto, string? descripcion,
        DateTime? fecha, decimal importe, string? usuario) =>
        db.ExecuteAsync("spTms_UpdateGastoViaje",
            new { id = gastoId, c = concepto, d = descripcion, f = fecha, imp = importe, u = usuario });

    public static Task<int> AprobarAsync(IDbConnection db, int gastoId, bool aprobado, string? usuario) =>
        db.ExecuteAsync("spTms_AprobarGastoViaje", new { id = gastoId, ap = aprobado, u = usuario });

    /// <summary>
    /// The affected-row count is not returned to the caller.
    /// </summary>
    public static Task EliminarAsync(IDbConnection db, int gastoId) =>
        db.ExecuteAsync("spTms_DeleteGastoViaje", new { id = gastoId });
}
