/*
 * Gets the customer code fields for entering an invoice into the ERP. It first checks whether the
 * entry function exists, then passes that flag to the repository with the invoice document type. A
 * code of zero or less yields null.
 */
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        private async Task<(long CustomerCodeId, string CustomerCode)?> ObtenerCamposIngresoAsync(
            SqlConnection c,
            int beid,
            long docBase,
            decimal subtotal
        )
        {
            var tieneFunIngreso = await ExisteFuncionIngresoAsync(c, null);

            var (codigo, codigoRaw) = await RepoIngresoErpSql.ObtenerCamposIngresoAsync(
                c,
                tieneFunIngreso,
                beid,
                TipoDocumentoVenta.Factura,
                docBase,
                subtotal
            );

            return codigo > 0 ? (codigo, codigoRaw) : null;
        }
    }
}
