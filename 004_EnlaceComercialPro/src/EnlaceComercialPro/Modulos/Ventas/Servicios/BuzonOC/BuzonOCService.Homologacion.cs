/*
 * Steps the homologation, tax and ERP-entry pieces of BuzonOCService (.SkuImpuestosExtraccion, .Equivalencias, _IngresarErp)
 * call by name and that stood nowhere, written from those calls: joins to BuzonOCHomologacionDatos,
 * BuzonOCImpuestosDatos and BuzonOCRevisionDatos where they hold the step, the rest over the
 * compile-only holder SqlEBOErp (their statements are not in the source).
 */
using System.Data;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>Tipos de documento de venta del ERP que pide el ingreso de una factura.</summary>
    internal static class TipoDocumentoVenta
    {
        public const string Factura = "F";
    }

    internal static class RepoIngresoErpSql
    {
        public static Task<(long CustomerCodeId, string CustomerCode)> ObtenerCamposIngresoAsync(IDbConnection c, bool conFuncion,
            int beid, string tipoDocumento, long docBase, decimal subtotal) =>
            c.QueryFirstOrDefaultAsync<(long, string)>(SqlEBOErp.CamposIngreso,
                new { conFuncion, beid, tipo = tipoDocumento, docBase, subtotal });
    }

    public partial class BuzonOCService
    {
        private static async Task<bool> ExisteFuncionIngresoAsync(SqlConnection c, SqlTransaction? tx) =>
            await c.ExecuteScalarAsync<int?>(SqlEBOErp.ExisteFuncionIngreso, transaction: tx) == 1;

        // ---- homologación SKU (.SkuImpuestosExtraccion) ----
        private static Task<long?> ObtenerIdClienteDeOcAsync(SqlConnection c, SqlTransaction tx, int beid) =>
            BuzonOCHomologacionDatos.ClienteVivoAsync(c, tx, beid);

        private static Task<SkuCliente?> ObtenerProductoCatalogoAsync(SqlConnection c, SqlTransaction tx, long productId) =>
            BuzonOCHomologacionDatos.ProductoVivoAsync(c, tx, productId);

        private static Task<int> InsertarHomologacionSkuAsync(SqlConnection c, SqlTransaction tx, long customerId, string codigo, string descripcion, int productId) =>
            BuzonOCHomologacionDatos.InsertarSkuAsync(c, tx, productId, customerId, codigo, descripcion);

        private static Task<(int? IdImpuesto, string Nombre)> ObtenerImpuestoOcAsync(SqlConnection c, int idEntrante, SqlTransaction tx) =>
            c.QueryFirstOrDefaultAsync<(int?, string)>(SqlEBOErp.ImpuestoOc, new { id = idEntrante }, tx);

        private static Task<IEnumerable<(int Mod, string? Tipo, decimal? Tasa)>> ListarImpuestosAsync(SqlConnection c, SqlTransaction tx) =>
            BuzonOCImpuestosDatos.TiposAsync(c, tx);

        private static Task<IEnumerable<(int Mod, int Id, string? Nombre, decimal Tasa)>> ListarRetencionesAsync(SqlConnection c, int[] ids, SqlTransaction tx) =>
            BuzonOCImpuestosDatos.RetencionesAsync(c, ids, tx);

        private static Task<IEnumerable<BuzonBitacora>> ListarBitacoraAsync(SqlConnection c, int idEntrante) =>
            BuzonOCRevisionDatos.LeerBitacoraAsync(c, idEntrante);

        private static OcExtraida? ParsearOcExtraida(string respuesta) => OrdenCompraPdfParser.DesdeJsonIa(respuesta);

        // ---- equivalencias por nombre (.Equivalencias) ----
        private static readonly Regex Espacios = new(@"\s+", RegexOptions.Compiled, TimeSpan.FromSeconds(1));

        /// <summary>Código del cliente sin espacios y en mayúsculas; null si viene vacío.</summary>
        private static string? NormalizarSku(string? codigo)
        {
            var s = Espacios.Replace(codigo ?? "", "").ToUpperInvariant();
            return s.Length == 0 ? null : s;
        }

        /// <summary>Descripción como patrón: espacios colapsados, mayúsculas.</summary>
        private static string TruncarPatron(string? descripcion) =>
            Espacios.Replace((descripcion ?? "").Trim(), " ").ToUpperInvariant();

        private static Task<long?> LeerEquivalenciaPorSkuAsync(SqlConnection c, SqlTransaction tx, long customerId, string sku) =>
            BuzonOCHomologacionDatos.SkuPorCodigoAsync(c, tx, customerId, sku);

        private static async Task<IEnumerable<(long EquivalenceId, string Nombre)>> LeerEquivalenciasPatronAsync(SqlConnection c, SqlTransaction tx, long customerId) =>
            (await BuzonOCHomologacionDatos.SkusSinCodigoAsync(c, tx, customerId)).Select(x => (x.ProductId, x.Desc));

        /// <summary>La equivalencia guardada aplica cuando su patrón es el de la descripción (sin importar mayúsculas ni espacios).</summary>
        private static bool EsPatronDescripcionActivo(string? nombre, string patron) =>
            !string.IsNullOrWhiteSpace(nombre) && string.Equals(TruncarPatron(nombre), patron, StringComparison.OrdinalIgnoreCase);

        private static Task ActualizarPatronEquivalenciaAsync(SqlConnection c, SqlTransaction tx, int productId, string? patron, long equivalenceId) =>
            BuzonOCHomologacionDatos.ActualizarSkuAsync(c, tx, productId, patron ?? "", equivalenceId);

        private static Task CrearEquivalenciaPatronAsync(SqlConnection c, SqlTransaction tx, int productId, long customerId, string? sku, string? patron) =>
            BuzonOCHomologacionDatos.InsertarSkuAsync(c, tx, productId, customerId, sku ?? "", patron ?? "");
    }
}
