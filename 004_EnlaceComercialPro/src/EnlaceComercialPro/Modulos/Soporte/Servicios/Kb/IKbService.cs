/*
 * Manages knowledge-base categories and articles. Both can be found by slug, and articles also by
 * id. Articles can be filtered by category, published flag and text, or suggested from free text.
 * Views and votes are recorded per article.
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Kb;

/// <summary>Base de conocimiento: categorías, artículos, vistas y votos.</summary>
public interface IKbService
{
    Task<IEnumerable<KbCategoriaDto>> ListarCategoriasAsync(bool soloActivas);
    Task<KbCategoriaDto?> GetCategoriaPorSlugAsync(string slug);
    Task<int> GuardarCategoriaAsync(KbCategoriaDto req);
    Task EliminarCategoriaAsync(int id);
    Task<IEnumerable<KbArticuloDto>> ListarArticulosAsync(int? idCategoria, bool soloPublicados, string? texto);
    Task<IEnumerable<KbArticuloDto>> BuscarSugeridosAsync(string texto, int top = 5);
    Task<KbArticuloDto?> GetArticuloAsync(int id);
    Task<KbArticuloDto?> GetArticuloPorSlugAsync(string slug);
    Task<int> GuardarArticuloAsync(KbArticuloDto req, string usuario);
    Task EliminarArticuloAsync(int id);
    /// <summary>
    /// View and vote recording both take the visitor's ip and return a bool outcome.
    /// </summary>
    Task<bool> RegistrarVistaAsync(int idArticulo, string ip, string userAgent);
    Task<bool> VotarAsync(int idArticulo, bool positivo, string ip);
}
