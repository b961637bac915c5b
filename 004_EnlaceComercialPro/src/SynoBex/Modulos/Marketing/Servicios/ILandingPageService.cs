/*
 * Landing page contract, scoped by an optional company. It covers listing, getting, saving,
 * deleting and publishing pages, saving a design as HTML and CSS, view and lead counters, and slug
 * generation. GetBySlugPublicoAsync takes no company, and GuardarDisenoAsync needs a non-null one.
 */
namespace EnlaceComercialPro.Modulos.Marketing.Servicios;

/// <summary>Landing pages y formularios embebibles.</summary>
public interface ILandingPageService
{
    Task<IReadOnlyList<LandingPage>> ListarAsync(string? empresa);
    Task<LandingPage?> GetAsync(int id, string? empresa);
    Task<LandingPage?> GetBySlugPublicoAsync(string slug);
    /// <returns>(ok, error, id) — el id se aprovisiona la primera vez.</returns>
    Task<(bool ok, string error, int id)> GuardarAsync(LandingPage lp, string? empresa, string usuario);
    Task EliminarAsync(int id, string? empresa);
    Task PublicarAsync(int id, string? empresa, bool publicar);
    Task<bool> GuardarDisenoAsync(int id, string empresa, string html, string css);
    Task IncVistaAsync(int id);
    Task IncLeadAsync(int id);
    string Slugify(string s);
}
