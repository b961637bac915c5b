/*
 * Admin CRUD for help-desk catalogues: categories, activity types, teams with their members, and
 * skills. Every list defaults to including inactive entries.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface IHelpDeskCatalogosAdminService
{
    // ---- Categorías ----
    Task<IEnumerable<HdCategoriaDto>> ListarCategoriasAsync(bool soloActivas = false);
    Task<int> GuardarCategoriaAsync(HdCategoriaDto c);
    Task EliminarCategoriaAsync(int idCategoria);

    // ---- Tipos de actividad ----
    Task<IEnumerable<HdTipoActividadDto>> ListarTiposActividadAsync(bool soloActivas = false);
    /// <summary>
    /// Activity types are keyed by a string code, so saving returns no Id and deleting takes the
    /// code.
    /// </summary>
    Task GuardarTipoActividadAsync(HdTipoActividadDto t);
    Task EliminarTipoActividadAsync(string codigo);

    // ---- Equipos ----
    Task<IEnumerable<HdEquipoDto>> ListarEquiposAsync(bool soloActivos = false);
    Task<int> GuardarEquipoAsync(HdEquipoDto e);
    Task EliminarEquipoAsync(int idEquipo);
    Task<IEnumerable<int>> MiembrosEquipoAsync(int idEquipo);
    /// <summary>
    /// Takes a whole set of user Ids, the same shape MiembrosEquipoAsync returns, so the editor can
    /// load the list, edit it and send it back complete.
    /// </summary>
    Task GuardarMiembrosEquipoAsync(int idEquipo, IEnumerable<int> idsUsuario);

    // ---- Skills ----
    Task<IEnumerable<HdSkillDto>> ListarSkillsAsync(bool soloActivas = false);
    Task<int> GuardarSkillAsync(HdSkillDto s);
    Task EliminarSkillAsync(int idSkill);
}
