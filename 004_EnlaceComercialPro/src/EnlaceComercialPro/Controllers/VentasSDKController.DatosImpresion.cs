/*
 * Steps the sale reprint (documentos/{id}/reimprimir, carried from the module copy) calls, written
 * from its calls as joins to DocumentosSdkImpresionDatos on this controller's connection.
 */
using EnlaceComercialPro.Modulos.Ventas.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers;

public partial class VentasSDKController
{
    private static SqlConnection Db(string connectionString) => new(connectionString);

    private static Task<dynamic?> CargarDocumentoAsync(SqlConnection cn, long id) => DocumentosSdkImpresionDatos.VentaAsync(cn, id);

    // -1 when the sale has no customer or does not exist.
    private static async Task<long> ClienteDelDocumentoAsync(SqlConnection cn, long id) =>
        await DocumentosSdkImpresionDatos.ClienteDelDocumentoAsync(cn, id, venta: true) ?? -1L;

    private static Task<List<dynamic>> CargarPartidasAsync(SqlConnection cn, long id) => DocumentosSdkImpresionDatos.LineasAsync(cn, id);

    private static Task<dynamic?> CargarEmisorAsync(SqlConnection cn) => DocumentosSdkImpresionDatos.EmpresaAsync(cn);

    // The print format is chosen by document type; the ERP keeps no template per document.
    private static Task<string?> RutaPlantillaDocumentoAsync(SqlConnection cn, long id, int[] tiposDocumento) =>
        DocumentosSdkImpresionDatos.RutaPlantillaAsync(cn, tiposDocumento);

    private static Task<string?> RutaPlantillaPorTipoAsync(SqlConnection cn, int tipoDocumento) =>
        DocumentosSdkImpresionDatos.RutaPlantillaAsync(cn, new[] { tipoDocumento });

    private static Task<string?> RutaPlantillaPredeterminadaAsync(SqlConnection cn, int tipoDocumento) =>
        DocumentosSdkImpresionDatos.RutaPlantillaAsync(cn, new[] { tipoDocumento }, soloPredeterminada: true);

    private static string Txt(object? v) => StringOrEmpty(v);

    private static decimal Dec(object? v) => ToDec(v);
}
