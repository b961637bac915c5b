/*
 * Help-desk catalogues of reply templates (optionally filtered by category), categories and tags,
 * plus reading and saving the classification of one ticket.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Catalogos;

/// <summary>Plantillas de respuesta + categorías + tags.</summary>
public interface ICatalogosService
{
    Task<IReadOnlyList<PlantillaItem>> ListarPlantillasAsync(string? categoria = null);
    Task<IReadOnlyList<CategoriaItem>> ListarCategoriasAsync();
    Task<IReadOnlyList<TagItem>> ListarTagsAsync();
    Task<ClasificacionTicket> GetClasificacionAsync(int idTicket);
    Task GuardarClasificacionAsync(int idTicket, GuardarClasificacionRequest req);
}
