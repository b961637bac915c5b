/*
 * Written from its caller (EnlaceStudioReportService.CatalogoParaPromptAsync), which lists a
 * source's grouping fields and metrics for the AI: a stored list of name variants (separated by
 * '|', ';' or ',') becomes one readable list.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class CatalogoDaxService
{
    public static string DesmenuzarVariantes(string variantes) =>
        string.Join(", ", variantes.Split(new[] { '|', ';', ',' }, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Distinct(StringComparer.OrdinalIgnoreCase));
}
