/*
 * Declares the company 360 view: hierarchy reads and re-parenting, the account team, a unified
 * timeline and the extended account sheet. The hierarchy methods share one rule, no cycles.
 * GetEmpresasDisponiblesParaPadreAsync offers only valid parents and CambiarPadreAsync validates
 * again, so a picker and a direct call stay consistent. Team members are addressed by their own
 * id.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

public interface IEmpresas360Service
{
    /// <summary>
    /// Devuelve todo el árbol jerárquico de una empresa: la raíz, sus hijas,
    /// los hijos de los hijos, etc., plano con Nivel calculado (1, 2, 3, ...).
    /// </summary>
    Task<List<EmpresaJerarquiaNodo>> GetJerarquiaCompletaAsync(int idEmpresaRaiz);

    /// <summary>
    /// Lista las empresas que pueden ser padre de la empresa especificada.
    /// Excluye a sí misma y a sus descendientes (evita ciclos).
    /// </summary>
    Task<List<Empresa>> GetEmpresasDisponiblesParaPadreAsync(int idEmpresa, string? soloDe = null);

    /// <summary>Reasigna el padre de una empresa con validación anti-ciclo.</summary>
    Task CambiarPadreAsync(int idEmpresa, int? idEmpresaPadre);

    /// <summary>Team comercial: los vendedores asignados a una cuenta.</summary>
    Task<IEnumerable<MiembroTeamDto>> ListarTeamAsync(int idEmpresa);
    Task<int> AgregarMiembroAsync(int idEmpresa, AgregarMiembroTeamReq req);
    Task QuitarMiembroAsync(int idMiembro);
    /// <summary>
    /// Resolves the owning company of a member, so access can be checked on that company before
    /// QuitarMiembroAsync, which takes only the member id.
    /// </summary>
    Task<int> EmpresaDeMiembroAsync(int idMiembro);

    /// <summary>Timeline unificado del lado de la empresa.
    /// Empresa es entidad de 1er nivel; su historial CRM se construye sobre los prospectos
    /// ligados via CRM_Prospecto_Maestro.
    /// Mezcla: cambios de estatus de cotización, firmas, eventos de cuenta, lineage,
    /// nacimiento (el primer prospecto que la contrastó).
    /// </summary>
    Task<IEnumerable<EventoTimeline>> GetTimelineAsync(int idEmpresa, int limite = 100);

    // ── Ficha de cuenta CRM ──
    /// <summary>Devuelve la ficha extendida que vive en CRM_Empresas_Extras
    /// (tipo de cuenta, descripción, sitio web) — o un objeto vacío si la
    /// empresa todavía no la tiene cargada.</summary>
    Task<EmpresaExtras> GetExtrasAsync(int idEmpresa);

    /// <summary>Upsert de la ficha extendida sobre CRM_Empresas_Extras.</summary>
    Task ActualizarExtrasAsync(int idEmpresa, ActualizarExtrasEmpresaReq req);
}
