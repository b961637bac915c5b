/*
 * Steps the PDF upload piece of BuzonOCService (.SubirPdf) calls by name and that stood nowhere, written
 * from those calls: its repository (BuzonOCRepositorio) is the upload flow of BuzonOCDatos, the PDF
 * reading is OrdenCompraPdfParser and the AI reading is the .SkuImpuestosExtraccion piece's.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        /// <summary>Prefijo del candado de subida por hash del PDF.</summary>
        private const string PrefijoClaveHash = "BuzonOC|subida|";

        private static OcExtraida ExtraerDelPdf(Stream pdf) => OrdenCompraPdfParser.Parse(pdf);

        private Task<OcExtraida?> ExtraerConIaAsync(byte[] pdf, string archivo) => ExtraerConIAAsync(pdf, archivo);

        private static string? Recorta(string? s, int n) => Cortar(s, n);

        private Task RegistrarBitacoraAsync(int idEntrante, string accion, string? detalle, string? usuario) =>
            RegistrarEventoAsync(idEntrante, accion, detalle, usuario);

        private static class BuzonOCRepositorio
        {
            public static Task<int?> BuscarDuplicadoPorHashAsync(SqlConnection c, string hash, SqlTransaction? tx) =>
                BuzonOCDatos.EntradaPorHashAsync(c, hash, tx);

            public static Task<int> ObtenerSistemaDeAjusteAsync(SqlConnection c, SqlTransaction tx, string recurso) =>
                BuzonOCDatos.CandadoSubidaAsync(c, tx, recurso);

            public static Task<string?> ObtenerRfcPropioAsync(SqlConnection c, SqlTransaction tx) => BuzonOCDatos.RfcPropioAsync(c, tx);

            public static Task<int?> BuscarClientePorRfcAsync(SqlConnection c, SqlTransaction tx, string rfc) => BuzonOCDatos.ClientePorRfcAsync(c, tx, rfc);

            public static Task<int?> BuscarOcDuplicadaAsync(SqlConnection c, SqlTransaction tx, string rfc, string numeroOc) =>
                BuzonOCDatos.DuplicadoAsync(c, tx, rfc, numeroOc);

            public static Task<int> InsertarEntranteAsync(SqlConnection c, SqlTransaction tx, bool conCorreo, BuzonEntradaNueva p) =>
                BuzonOCDatos.InsertarEntradaAsync(c, tx, conCorreo, p);

            public static Task<int> InsertarLineaEntranteAsync(SqlConnection c, SqlTransaction tx, int id, int linea, string? cod, string? descripcion,
                string? moneda, decimal cantidad, decimal precioUnitario, decimal importe, bool cuadra) =>
                BuzonOCDatos.InsertarRenglonAsync(c, tx, id, linea, cod, descripcion, moneda ?? "", cantidad, precioUnitario, importe, cuadra);
        }
    }
}
