using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;

/// <summary>Dedup de prospectos por similitud (módulo Leads), reusable: el guardado
/// manual, la ingesta de leads externos y el ingest de WhatsApp.</summary>
public interface IProspectoDedupService
{
    /// <summary>Candidatos probables para una consulta, acotados al acceso del operador.</summary>
    /// <param name="empresaOrigen">Marca del visitante en A2A; si se pasa,
    /// el match de duplicados se acota a esa marca (null/"" u origen sin marca = sin cambios).</param>
    Task<List<DupCandidato>> BuscarDuplicadosAsync(
        DedupQuery q, int? excluirId, string? soloDe, string? empresaOrigen = null);

    /// <summary>Resuelve automáticamente un lead entrante: el prospecto duplicado exacto
    /// más antiguo (para ENRIQUECER su historial), o 0 si no hay → el ingest crea nuevo.</summary>
    /// <param name="empresaOrigen">Marca del visitante en A2A; acota el match
    /// de Strong a la misma marca (null/"" u origen sin marca = sin cambios).</param>
    Task<int> ResolverParaIngestaAsync(DedupQuery q, string? empresaOrigen = null);

    /// <summary>Fusiona un duplicado EN un prospecto sobreviviente: reapunta
    /// los hijos (actividades, notas, contactos, licencias, interacciones, relaciones) y archiva
    /// el duplicado (borrado lógico, trazable + un registro en el timeline del sobreviviente).</summary>
    Task<FusionResult> FusionarAsync(int dupId, int sobrevId, string usuario);
}
