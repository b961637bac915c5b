/*
 * Members of ComprasFlujoController that the IniciarAprobacion piece (oc/{id}/iniciar, oc-estados) calls and that stand
 * in no piece, written from its calls: the recipe costs come from the module's RecetarioMotor and
 * price each cost movement (recipe cost × quantity); the line check is the requisition rule of
 * RequisicionReglas. The PO header, total, transition, cost movements, executor lines and the
 * order-state list read statements that are not in the source: compile-only ComprasFlujoOcFacturasSql.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private static SqlConnection NC(string cs) => new(cs);

    private static Task<(int idPlantaOrigen, string? refFolio, int? idReq)> ObtenerCabeceraAsync(SqlConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<(int, string?, int?)>(ComprasFlujoOcFacturasSql.CabeceraOcIniciar, new { id });

    /// <summary>Motivo por el que las líneas no se pueden comprar (mismo criterio que la requisición); null si están bien.</summary>
    private static string? ValidarLovs(List<RecReqLinRow> lineas) => MotivoBloqueoLineas(lineas);

    private static async Task<decimal> TotalOcAsync(SqlConnection db, int id) =>
        await db.ExecuteScalarAsync<decimal?>(ComprasFlujoOcFacturasSql.TotalOc, new { id }) ?? 0m;

    private static async Task<List<(int IdReceta, int Cantidad)>> ObtenerLineasExecutorAsync(SqlConnection db, int idReq) =>
        (await db.QueryAsync<(int, int)>(ComprasFlujoOcFacturasSql.LineasExecutor, new { idReq })).ToList();

    // Costo de cada receta de la petición en curso, que llena el motor y lee LineaMov.
    private readonly Dictionary<int, decimal> _costoRecetaOc = new();

    private async Task<MotorCostosOc> FolioRecetaMotor(SqlConnection db) => new(await ReceUtil.CargarMotorAsync(db), _costoRecetaOc);

    private sealed class MotorCostosOc(RecetarioMotor motor, Dictionary<int, decimal> costos)
    {
        public async Task<Dictionary<int, (string Nombre, int Insumos, SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.CostoReceta Costo)>> CostosRecetasAsync(SqlConnection db, IEnumerable<int> ids)
        {
            var r = await motor.CostosRecetasAsync(db, ids);
            foreach (var (id, c) in r) costos[id] = c.Costo.Total;
            return r;
        }
    }

    /// <summary>Movimiento de costo de una receta: su costo por la cantidad (null si el motor no la costeó).</summary>
    private (int idReceta, int cantidad, decimal? costo) LineaMov(int idReceta, int cantidad) =>
        (idReceta, cantidad, _costoRecetaOc.TryGetValue(idReceta, out var c) ? Math.Round(c * cantidad, 2) : null);

    private static Task<int> TransicionOcAsync(SqlConnection db, SqlTransaction tx, int id, string usuario, string accion, decimal costoEstimado) =>
        db.ExecuteAsync(ComprasFlujoOcFacturasSql.TransicionOc, new { id, usuario, accion, costoEstimado }, tx);

    private static async Task ReemplazarMovimientosAsync(SqlConnection db, SqlTransaction tx, int id, List<(int idReceta, int cantidad, decimal? costo)> movimientos)
    {
        await db.ExecuteAsync(ComprasFlujoOcFacturasSql.BorrarMovimientosOc, new { id }, tx);
        foreach (var m in movimientos)
            await db.ExecuteAsync(ComprasFlujoOcFacturasSql.InsertarMovimientoOc, new { id, m.idReceta, m.cantidad, m.costo }, tx);
    }

    private static async Task<bool> TieneColumnasOdcReqsAsync(SqlConnection db) =>
        await db.ExecuteScalarAsync<int?>(ComprasFlujoOcFacturasSql.ColumnasOdcReqs) > 0;

    private static async Task<List<dynamic>> ListarEstadosOdcReqAsync(SqlConnection db, long ocId) =>
        (await db.QueryAsync(ComprasFlujoOcFacturasSql.EstadosOdcReq, new { ocId })).ToList();

    private Task RegistrarBitacoraAsync(string accion, long? ocId, long? documentId, decimal? monto, bool ok, string? detalle) =>
        RegistrarBitacoraAsync(accion, ocId ?? 0L, documentId ?? 0L, monto, ok, detalle);
}
