/*
 * Read side of the help-desk catalogues (templates filterable by category, categories, tags) plus
 * reading and saving one ticket's classification.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface ICatalogosService
{
    Task<IReadOnlyList<PlantillaItem>> ListarPlantillasAsync(string? categoria = null);
    Task<IReadOnlyList<CategoriaItem>> ListarCategoriasAsync();
    Task<IReadOnlyList<TagItem>> ListarTagsAsync();
    Task<ClasificacionTicket?> GetClasificacionAsync(int idTicket);
    Task GuardarClasificacionAsync(int idTicket, GuardarClasificacionRequest req);
}
