/*
 * ProductosSDKExcelParser, written from its caller (ProductosSDKController.ImportacionPrevia.cs): reads the workbook
 * through the module's ImportExcelLector. The mode is "simple" when no row brings a product key (a
 * list of names: the preview fills the defaults and makes each key from the name), else "completo".
 */
using EnlaceComercialPro.Modulos.Inventarios.Modelos;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ProductosSDKExcelParser
{
    public static async Task<(List<ImportRow> Filas, string Modo, List<string> ColumnasIgnoradas)> ParseAsync(Stream stream)
    {
        var (filas, _, ignoradas) = await ImportExcelLector.LeerAsync(stream);
        var modo = filas.All(f => string.IsNullOrWhiteSpace(f.ProductKey)) ? "simple" : "completo";
        return (filas, modo, ignoradas);
    }
}
