/*
 * Steps the order preview (vista-previa, carried from the module copy) calls, written from its
 * calls as joins to DocumentosSdkImpresionDatos on this controller's connection.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers;

public partial class PedidosSDKController
{
    private static Task<dynamic?> ObtenerDocumentoDetalleAsync(SqlConnection db, long id) => DocumentosSdkImpresionDatos.PedidoAsync(db, id);

    // -1 when the order has no customer or does not exist.
    private static async Task<long> ClienteDelDocumentoAsync(SqlConnection db, long id) =>
        await DocumentosSdkImpresionDatos.ClienteDelDocumentoAsync(db, id, venta: false) ?? -1L;

    private static Task<List<dynamic>> ObtenerDocumentoLineasAsync(SqlConnection db, long id) => DocumentosSdkImpresionDatos.LineasAsync(db, id);

    private static Task<dynamic?> ObtenerEmpresaAsync(SqlConnection db) => DocumentosSdkImpresionDatos.EmpresaAsync(db);

    // The print format is chosen by document type; the ERP keeps no template per order.
    private static Task<string?> ObtenerRutaPlantillaAsync(SqlConnection db, long id, int[] tiposDocumento) =>
        DocumentosSdkImpresionDatos.RutaPlantillaAsync(db, tiposDocumento);

    private static string Texto(object? v) => StringOrEmpty(v);

    private static decimal Numero(object? v) => ToDec(v);
}
