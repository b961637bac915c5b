/*
 * Knowledge-base contract: categories and articles found by id or slug, saved and deleted, plus
 * view and vote tracking. Listings can be limited to active categories or published articles, and
 * articles can be filtered by category and text.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Kb;

public interface IKbService
{
    // ── Categorías ────────────────────────────────────────
    Task<IEnumerable<KbCategoriaDto>> ListarCategoriasAsync(bool soloActivas);
    Task<KbCategoriaDto?> GetCategoriaPorSlugAsync(string slug);
    Task<int> GuardarCategoriaAsync(KbCategoriaDto req);
    Task EliminarCategoriaAsync(int id);

    // ── Artículos ─────────────────────────────────────────
    Task<IEnumerable<KbArticuloDto>> ListarArticulosAsync(int? idCategoria, bool soloPublicados, string? texto);
    Task<KbArticuloDto?> GetArticuloAsync(int id);
    Task<KbArticuloDto?> GetArticuloPorSlugAsync(string slug);
    Task<int> GuardarArticuloAsync(KbArticuloDto req, string? usuario);
    Task EliminarArticuloAsync(int id);

    // ── Analytics ─────────────────────────────────────────
    Task<bool> RegistrarVistaAsync(int idArticulo, string? ip, string? userAgent);
    Task<bool> VotarAsync(int idArticulo, bool positivo);
}
