/*
 * Steps the bridge invoicing piece of BuzonOCService (.FacturarEntrada, FacturarAsync) calls by name and that
 * stood nowhere, written from those calls: the connection extensions it names are the steps of
 * BuzonOCFacturaDatos (lines, products, agreed prices, same-PO invoice, per-line balances, status,
 * product link, document total) and of the lock of BuzonOCLigarDatos; the rest run over the
 * compile-only holder SqlEBOFacturar. The bridge client is the service's BridgeHttpClientFactory.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>
    /// Extension methods named as the invoicing code calls them on its connection; each one
    /// forwards to a Ventas data class or runs a SqlEBOFacturar query.
    /// </summary>
    internal static class BuzonFacturarConexion
    {
        /// <summary>
        /// A 1 from the lock helper means acquired and maps to 0; anything else maps to -1, which
        /// FacturarAsync treats as the record being billed by another user.
        /// </summary>
        public static async Task<int> TrySpIdempotenciaLockAsync(this SqlConnection c, string llave) =>
            await BuzonOCLigarDatos.CandadoSesionAsync(c, llave) == 1 ? 0 : -1;

        /// <summary>
        /// FacturarAsync calls this in its finally block on the same connection that took the lock.
        /// </summary>
        public static Task LiberarSpIdempotenciaLockAsync(this SqlConnection c, string llave) => BuzonOCLigarDatos.LiberarCandadoAsync(c, llave);

        /// <summary>
        /// Dapper maps the columns by position into the seven-element tuple, so the query's column
        /// order must match. With no row every element is null, which FacturarAsync reads as a
        /// missing CFDI XML.
        /// </summary>
        public static Task<(string? Estatus, int? ClienteId, string? OrdenCompra, string? Moneda, decimal? Total, decimal? TasaIva, long? Referencia)> GetSpParticularPorIdAsync(this SqlConnection c, int idEntrante) =>
            c.QueryFirstOrDefaultAsync<(string?, int?, string?, string?, decimal?, decimal?, long?)>(SqlEBOFacturar.Particular, new { id = idEntrante });

        /// <summary>
        /// Returns the current status from BuzonOCFacturaDatos.EstadoAsync; FacturarAsync keeps its
        /// earlier status when this gives null.
        /// </summary>
        public static Task<string?> GetSpUSLNuevoXmlPorRegistroAsync(this SqlConnection c, int idEntrante) => BuzonOCFacturaDatos.EstadoAsync(c, idEntrante);

        /// <summary>
        /// The result becomes the `extras` flag that gates every Bz step in FacturarAsync.
        /// </summary>
        public static Task<bool> TablaExisteBzAsync(this SqlConnection c, SqlTransaction? tx) => BuzonOCSeguimientoDatos.TablaFacturasAsync(c, tx!);

        /// <summary>
        /// With no row both values are null, and FacturarAsync then skips the mail duplicate check.
        /// </summary>
        public static Task<(long? IdCorreo, decimal? Total)> GetBzCorreoPorRegistroAsync(this SqlConnection c, int idEntrante) =>
            c.QueryFirstOrDefaultAsync<(long?, decimal?)>(SqlEBOFacturar.CorreoPorRegistro, new { id = idEntrante });

        public static Task BzIngerirIdAsync(this SqlConnection c, int idEntrante) => c.ExecuteAsync(SqlEBOFacturar.IngerirId, new { id = idEntrante });

        public static Task<IEnumerable<(int Linea, string Concepto, decimal Cant, decimal Valor, decimal Importe, string Desc)>> GetBzLineasCfdiAsync(this SqlConnection c, int idEntrante) =>
            BuzonOCFacturaDatos.RenglonesAsync(c, idEntrante);

        public static Task<IEnumerable<BuzonSaldoLinea>> GetBzSaldosAsync(this SqlConnection c, int idEntrante, SqlTransaction? tx) =>
            BuzonOCSeguimientoDatos.SaldoLineasAsync(c, idEntrante, false, tx!);

        public static Task<IEnumerable<BuzonProducto>> GetSpSaicILLPorIdsAsync(this SqlConnection c, int[] ids) => BuzonOCFacturaDatos.ProductosAsync(c, ids);

        /// <summary>
        /// Pairs each product id with its agreed price. The id is cast to int so it matches the
        /// keys FacturarAsync looks up with productoPorLinea values, and a repeated id would make
        /// its ToDictionary throw.
        /// </summary>
        public static async Task<IEnumerable<(int, decimal)>> GetSpEmpresaMostradorPreciosPorLineasAsync(this SqlConnection c, int? clienteId, int[] ids) =>
            (await BuzonOCFacturaDatos.PactadosAsync(c, clienteId, ids)).Select(p => ((int)p.ProductId, p.Pactado));

        /// <summary>
        /// A returned id of 0 or less is read by FacturarAsync as no matching invoice.
        /// </summary>
        public static Task<(long, string?)> GetFacturaPorOrdenCompraAsync(this SqlConnection c, int? clienteId, int mod, string oc, int idEntrante) =>
            BuzonOCFacturaDatos.FacturaMismaOcAsync(c, clienteId, mod, oc, idEntrante)!;

        public static Task ActualizarTotalBzAsync(this SqlConnection c, int idEntrante, decimal total) =>
            c.ExecuteAsync(SqlEBOFacturar.ActualizarTotal, new { id = idEntrante, total });

        public static Task RegistrarSaldoLineaAsync(this SqlConnection c, SqlTransaction tx, int idEntrante, long documentId, int linea, decimal cantidad, decimal importe, string usuario) =>
            BuzonOCFacturaDatos.InsertarFacturaRenglonAsync(c, tx, idEntrante, documentId, linea, cantidad, importe, usuario);

        public static Task ActualizarEstatusEntranteAsync(this SqlConnection c, SqlTransaction tx, bool extras, string nuevo, long documentId, string usuario, int idEntrante) =>
            BuzonOCFacturaDatos.MarcarFacturadaAsync(c, tx, extras, nuevo, documentId, usuario, idEntrante);

        /// <summary>
        /// Runs raw SQL text inside the transaction; FacturarAsync builds its catalogue update by
        /// concatenating a numeric id.
        /// </summary>
        public static Task EjecutarAsync(this SqlConnection c, SqlTransaction tx, string sql) => c.ExecuteAsync(sql, transaction: tx);

        public static Task GuardarProductoLineaAsync(this SqlConnection c, SqlTransaction tx, int productId, int idEntrante, int linea) =>
            BuzonOCFacturaDatos.AsignarProductoAsync(c, tx, productId, idEntrante, linea);

        public static Task<decimal?> GetTotalDocumentoAsync(this SqlConnection c, long documentId) => BuzonOCFacturaDatos.TotalConRetencionAsync(c, documentId);

        /// <summary>Impuesto de la factura: el elegido o el sugerido para el cliente (.Impuestos); el tercer valor es el error.</summary>
        public static async Task<(int, string?, string?)> ResolverImpuestoAsync(this SqlConnection c, int clienteId, decimal? tasaIva, int? taxTypeId)
        {
            // SugerirImpuestoAsync takes taxTypeId before tasaIva, so the arguments are reordered
            // here. FacturarAsync reads Item1 as the tax id, Item2 as its name and Item3 as an
            // error.
            var (id, nombre, error) = await BuzonOCService.SugerirImpuestoAsync(c, clienteId, taxTypeId, tasaIva);
            return (id, nombre, error);
        }
    }

    internal static class BuzonCfdiValidador
    {
        /// <summary>
        /// Returns null when method, form and use are accepted, otherwise an error text that
        /// FacturarAsync returns unchanged.
        /// </summary>
        public static string? Validar(string? metodo, string? forma, string? uso) => CatalogosCfdi.Validar(metodo, forma, uso);
    }

    public partial class BuzonOCService
    {
        /// <summary>
        /// FacturarAsync creates its 60-second bridge client through this alias.
        /// </summary>
        private BridgeHttpClientFactory _sucursalHttp => _bridge;

        private static Task ActualizarEntranteAsync(SqlConnection c, int idEntrante) =>
            c.ExecuteAsync(SqlEBOFacturar.ActualizarEntrante, new { id = idEntrante });

        /// <summary>
        /// The nullable tuple makes a missing row come back as null instead of a default tuple;
        /// FacturarAsync treats any non-null result as already invoiced.
        /// </summary>
        private static Task<(long, string?)?> BuscarFacturaPorCorreoAsync(SqlConnection c, int clienteId, long idCorreo, decimal total) =>
            c.QueryFirstOrDefaultAsync<(long, string?)?>(SqlEBOFacturar.FacturaPorCorreo, new { clienteId, idCorreo, total });

        private static Task RevertirMarcaAsync(SqlConnection c, int idEntrante, bool extras) =>
            c.ExecuteAsync(SqlEBOFacturar.RevertirMarca, new { id = idEntrante, extras });

        private static Task<BuzonCfdi> ObtenerCfdiClienteAsync(SqlConnection c, int clienteId) => ObtenerCfdiAsync(c, clienteId);

        private static Task<bool> TieneSaldosPorLineaAsync(SqlConnection c, SqlTransaction tx) => BuzonOCSeguimientoDatos.TablaFacturasAsync(c, tx);

        private static Task<long?> ObtenerCatalogoClienteAsync(SqlConnection c, int clienteId, SqlTransaction tx) =>
            BuzonOCHomologacionDatos.CustomerIdAsync(c, clienteId, tx);

        private Task GuardarEquivalenciaAsync(SqlConnection c, SqlTransaction tx, long idCatalogo, string? codigo, string descripcion, int productId) =>
            UpsertEquivalenciaPorNombreAsync(c, tx, idCatalogo, codigo, descripcion, productId);

        /// <summary>
        /// Trims, and when the text is longer than n keeps n - 1 characters plus an ellipsis so the
        /// result is exactly n long, e.g. Preview("abcdef", 4) gives "abc…". An n of 0 with
        /// non-empty text throws.
        /// </summary>
        private static string Preview(string? s, int n) { s = (s ?? "").Trim(); return s.Length <= n ? s : s[..(n - 1)] + "…"; }

        /// <summary>
        /// A blank service message becomes a generic instruction to check the ERP; any other
        /// message is capped at 300 characters.
        /// </summary>
        private static string MensajeParaUsuario(string? mensaje) =>
            string.IsNullOrWhiteSpace(mensaje) ? "Revise la factura en el ERP antes de reintentar." : Preview(mensaje, 300);
    }
}
