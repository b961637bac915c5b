/*
 * Issuer and print-template reads of the quotation print (module CotizacionesSDKController),
 * joined to the reads the built print actions use (DocumentosSdkImpresionDatos: the owned business
 * entity and vwCPPrintFormat). No SQL in the source names a per-document template column, so a
 * quotation has no template of its own and the per-type template is used.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;

namespace EnlaceComercialPro.Modulos.Ventas;

public static class SqlCamposRepository
{
    public static async Task<dynamic?> ObtenerEmpresaAsync(IDbConnection db)
    {
        var fila = (IDictionary<string, object?>?)await DocumentosSdkImpresionDatos.EmpresaAsync(db);
        if (fila is null) return null;
        foreach (var k in new[] { "Colonia", "Pais", "Web" }) fila.TryAdd(k, "");
        fila["logo"] = fila["Logo"];
        return fila;
    }

    public static Task<string?> ObtenerRutaPlantillaAsync(IDbConnection db, long id) => Task.FromResult<string?>(null);

    public static Task<string?> ObtenerRutaPlantillaPorTipoAsync(IDbConnection db, int tipo) =>
        DocumentosSdkImpresionDatos.RutaPlantillaAsync(db, new[] { tipo });
}
