/*
 * The counter-receipt save of ContraReciboController.Actualizar (ActualizarContraRecibo), written from its
 * calls. Header, rows and marks join ContraReciboEscrituraDatos, which writes the same records
 * (tbMaestroContraRecibos, tbCR_MarcasFactura, Paquete_EB.vwParaCR) for the same MaestroContraRecibo.
 * The purchase-side steps whose tables are not in the source (CxP grouping, purchase-order
 * transaction marks, consumed liability concepts, rescheduling, the settlement-days parameter)
 * read FinanzasControladoresSql (compile-only), so they fail against a database.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Finanzas.Datos;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>A folio of the counter-receipt resolved to its invoice (ValidarFacturaEnBDAsync), or the
    /// reason it can't be used. The invoice's document id identifies it (EntradaAlmacenID).</summary>
    public sealed class FacturaCRResuelta
    {
        public string? Error { get; init; }
        public long DocumentID { get; init; }
        public long EntradaAlmacenID { get; init; }
        public string FolioBd { get; init; } = "";
        public string FolioCompleto { get; init; } = "";
    }

    internal static class ContraReciboRepository
    {
        // Every later statement of the save runs in the caller's transaction; an error aborts it whole.
        internal static Task PrepararTransaccionAsync(IDbConnection cn, IDbTransaction tx)
            => cn.ExecuteAsync("SET XACT_ABORT ON;", transaction: tx);

        internal static Task<int> ExisteContraReciboAsync(IDbConnection cn, IDbTransaction tx, int id)
            => ContraReciboEscrituraDatos.ExisteBloqueandoAsync(cn, tx, id);

        internal static Task<int> TieneAgrupacionRegistradaAsync(IDbConnection cn, IDbTransaction tx, int id)
            => cn.ExecuteScalarAsync<int>(FinanzasControladoresSql.AgrupacionRegistradaCR, new { id }, tx);

        internal static Task<DateTime?> GetFechaCRAgrupacionAsync(IDbConnection cn, IDbTransaction tx, int id)
            => ContraReciboEscrituraDatos.FechaAsync(cn, tx, id);

        internal static Task<long?> GetOCTransaccAnteriorAsync(IDbConnection cn, IDbTransaction tx, int id)
            => cn.ExecuteScalarAsync<long?>(FinanzasControladoresSql.OCTransaccAnteriorCR, new { id }, tx);

        internal static Task<int?> GetDuplicidadAsync(IDbConnection cn, IDbTransaction tx, int id, long documentId,
            long proveedor, string folio, string folioBd, string folioCompleto)
            => ContraReciboEscrituraDatos.OtroCrConFacturaAsync(cn, tx, id, documentId, proveedor, folio, folioBd, folioCompleto);

        internal static Task LimpiarConceptosPasivoConsumidoAsync(IDbConnection cn, IDbTransaction tx, int id)
            => cn.ExecuteAsync(FinanzasControladoresSql.LimpiarConceptosPasivoConsumidoCR, new { id }, tx);

        // The edited receipt keeps its id: its header takes the new supplier, date and plant.
        internal static Task SetearProveedorDetalleSinMarcaAsync(IDbConnection cn, IDbTransaction tx, MaestroContraRecibo data, int id)
            => ContraReciboEscrituraDatos.ActualizarAsync(cn, tx, data, id);

        internal static Task LimpiarFacturasAgrupacionCRAsync(IDbConnection cn, IDbTransaction tx, int id)
            => ContraReciboEscrituraDatos.BorrarDetallesAsync(cn, tx, id);

        internal static Task<int> InsertarContraReciboAsync(IDbConnection cn, IDbTransaction tx, MaestroContraRecibo data)
            => ContraReciboEscrituraDatos.InsertarAsync(cn, tx, data);

        internal static Task GuardarFacturaCRAsync(IDbConnection cn, IDbTransaction tx, string folio, int id, string planta, int orden, long documentId)
            => ContraReciboEscrituraDatos.InsertarDetalleAsync(cn, tx, folio, id, planta, orden, documentId);

        internal static Task RegistraProvisionDeCRAsync(IDbConnection cn, IDbTransaction tx, long documentId, int id, string fecha)
            => ContraReciboEscrituraDatos.MarcarFacturaAsync(cn, tx, documentId, id, fecha);

        internal static Task MarcarOCTransaccCRAsync(IDbConnection cn, IDbTransaction tx, int id, string folio, long documentId, DateTime fechaCR)
            => cn.ExecuteAsync(FinanzasControladoresSql.MarcarOCTransaccCR, new { id, folio, documentId, fechaCR }, tx);

        internal static Task<int> ReprogramarFacturasCRAsync(IDbConnection cn, IDbTransaction tx, int id)
            => cn.ExecuteScalarAsync<int>(FinanzasControladoresSql.ReprogramarFacturasCR, new { id }, tx);
    }

    internal static class FacturaCRReglas
    {
        // -1 when no DIAS_CADUCIDAD_LIQUIDACION parameter is in force (the check can't run);
        // otherwise how many of the supplier's settlements are older than that many days.
        internal static async Task<int> ProveedorYaLiquidadoAsync(IDbConnection cn, IDbTransaction tx, long proveedor)
        {
            var dias = await cn.ExecuteScalarAsync<int?>(FinanzasControladoresSql.DiasCaducidadLiquidacion, null, tx);
            if (dias is null) return -1;
            return await cn.ExecuteScalarAsync<int>(FinanzasControladoresSql.ProveedorLiquidado, new { proveedor, dias }, tx);
        }
    }
}
