/*
 * Steps the tax-suggestion and product-suggestion pieces of BuzonOCService (.Impuestos, .Productos)
 * call by name (RepoBuzonOC, ProductoService, MapearCandidatoSugerido, ...) and that stood nowhere,
 * written from those calls as joins to what holds each step: the .SkuImpuestosExtraccion piece's tax options, the
 * homologation and follow-up data classes, and the catalogue suggester ProductoSugeridor.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services.Productos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Extracto
{
    /// <summary>Normalización de descripciones para comparar renglones con el catálogo.</summary>
    public static class EnviosExtracto
    {
        /// <summary>
        /// Delegates to ProductoSugeridor.Limpiar, the same routine the private Normalizar below
        /// uses, so descriptions normalised through either entry point compare equal; unlike that
        /// one, it accepts null.
        /// </summary>
        public static string Normalizar(string? s) => ProductoSugeridor.Limpiar(s);
    }
}

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        /// <summary>
        /// Repository-shaped adapters that take the connection first and forward to the members
        /// that hold each query, reordering arguments where the callee's signature differs.
        /// </summary>
        private static class RepoBuzonOC
        {
            /// <summary>
            /// Moves the connection after ivaOc to match ListarOpcionesImpuestoAsync's order; null
            /// is passed for its third parameter.
            /// </summary>
            public static Task<List<BuzonImpuestoOpcion>> ListarOpcionesImpuestoAsync(SqlConnection c, decimal? ivaOc) =>
                BuzonOCService.ListarOpcionesImpuestoAsync(ivaOc, c, null!);

            /// <summary>
            /// Resolves the tax that applies to offer beid from the option list it is given,
            /// normally the one ListarOpcionesImpuestoAsync returned;
            /// CargarImpuestoAplicadoOrigenAsync makes the same call.
            /// </summary>
            public static Task<(int?, string?)> SugerirImpuestoAsync(SqlConnection c, int beid, List<BuzonImpuestoOpcion> opciones) =>
                ResolverImpuestoVigenteAsync(c, beid, null!, opciones);

            /// <summary>
            /// tx! only silences the nullable warning, so a null transaction still reaches
            /// SaldoLineasAsync as null.
            /// </summary>
            public static Task<IEnumerable<BuzonSaldoLinea>> ListarSaldoCompatibleAsync(SqlConnection c, int idEntrante, bool buscar, SqlTransaction? tx) =>
                BuzonOCSeguimientoDatos.SaldoLineasAsync(c, idEntrante, buscar, tx!);

            /// <summary>
            /// The answer is whatever BuzonOCLigarDatos.ExtrasListoAsync returns; tx reaches it as
            /// null when none is given.
            /// </summary>
            public static Task<bool> TieneOCConStockAsync(SqlConnection c, SqlTransaction? tx) =>
                BuzonOCLigarDatos.ExtrasListoAsync(c, tx!);

            public static Task<IEnumerable<SkuCliente>> SkusClienteAsync(SqlConnection c, long customerId, SqlTransaction? tx) =>
                BuzonOCHomologacionDatos.SkusAsync(c, customerId, tx);

            /// <summary>
            /// The patrones array and beid are forwarded unchanged, and the tuples come back with
            /// the element names shown.
            /// </summary>
            public static Task<IEnumerable<(string codigo_cliente, int mod, string descripcion_norm, string line_code)>> SkusClientePorOfertaAsync(SqlConnection c, int beid, string[] patrones) =>
                BuzonOCHomologacionDatos.HomologRespaldoAsync(c, beid, patrones);
        }

        private static class ProductoService
        {
            /// <summary>
            /// A null claveProdServ becomes "" here, so CandidatosAsync never receives null for it.
            /// </summary>
            public static Task<List<ProductoCandidato>> BuscarConAliasOperadorAsync(SqlConnection c, string descripcion, string? claveProdServ, bool soloVenta) =>
                ProductoSugeridor.CandidatosAsync(c, descripcion, claveProdServ ?? "", soloVenta);
        }

        /// <summary>
        /// Applies the same null-to-"" substitution as the search and passes the caller's
        /// normalizar through, so matching uses the caller's normalisation.
        /// </summary>
        private static ProductoSugerido? MapearCandidatoSugerido(string descripcion, string? claveProdServ, List<ProductoCandidato> candidatos,
            decimal? ivaPct, Func<string, string> normalizar) =>
            ProductoSugeridor.Mejor(descripcion, claveProdServ ?? "", candidatos, ivaPct, normalizar);

        /// <summary>
        /// Non-nullable twin of EnviosExtracto.Normalizar, backed by the same Limpiar.
        /// </summary>
        private static string Normalizar(string s) => ProductoSugeridor.Limpiar(s);

        /// <summary>
        /// The customer id is a nullable long, so callers must handle an offer that resolves to no
        /// customer.
        /// </summary>
        private static Task<long?> CustomerIdDeOfertaAsync(SqlConnection c, int beid, SqlTransaction? tx) =>
            BuzonOCHomologacionDatos.CustomerIdAsync(c, beid, tx);
    }
}
