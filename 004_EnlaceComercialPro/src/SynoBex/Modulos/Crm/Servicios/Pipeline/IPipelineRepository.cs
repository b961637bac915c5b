/*
 * Data-access contract for the lead pipeline board. It covers listing prospects and a cheap
 * refresh signature, reading, saving and deleting a prospect, the stage and close-reason catalogs,
 * KPIs, ownership and agent load, assignment, and stamping the origin company. The listing, the
 * heartbeat, the KPIs and the unassigned count share the optional soloDe and empOrigen filters, so
 * callers comparing their results must pass the same values to each.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public interface IPipelineRepository
{
    /// <summary>
    /// estatus and texto narrow the list; LatidoAsync takes the same estatus, soloDe and empOrigen
    /// but no texto, so text searches do not change the signature.
    /// </summary>
    Task<IEnumerable<Prospecto>> ListarAsync(string? estatus, string? texto, string? soloDe = null, string? empOrigen = null);
    /// <summary>Firma barata del tablero para auto-refrescar (no recargar la página ni
    /// el scroll) sobre los mismos filtros de ListarAsync.</summary>
    Task<string?> LatidoAsync(string? estatus, string? soloDe = null, string? empOrigen = null);
    Task<Prospecto?> GetAsync(int id);
    /// <summary>
    /// Saves from a request on behalf of a user and returns an int id.
    /// </summary>
    Task<int> GuardarAsync(ProspectoReq req, string usuario);
    Task<int?> BuscarIdPorRfcAsync(string rfc);
    /// <summary>Conecta el lead convertido al cliente real (<paramref name="idEmpresa"/>).</summary>
    Task LigarEmpresaConvertidaAsync(int idProspecto, int idEmpresa);
    Task EliminarAsync(int id);
    /// <summary>
    /// Takes the new status as plain text, with none of the close-reason, manager or trigger
    /// options that IPipelineAvanzadoService.CambiarEtapaAsync accepts.
    /// </summary>
    Task CambiarEstatusAsync(int id, string nuevoEstatus, string usuario);
    Task<IEnumerable<EtapaKanban>> ListarEtapasKanbanAsync();
    Task<IEnumerable<MotivoCierreLite>> ListarMotivosAsync(string tipo);
    /// <summary>
    /// Takes the same optional soloDe and empOrigen filters as ListarAsync.
    /// </summary>
    Task<PipelineKpis> KpisAsync(string? soloDe = null, string? empOrigen = null);
    /// <summary>Dueño actual del lead; null si no existe o no está asignado.</summary>
    Task<string?> DuenoDeAsync(int id);
    /// <summary>Agentes con su carga actual.</summary>
    Task<IEnumerable<AgenteCarga>> AgentesConCargaAsync();
    /// <summary>Única escritura de la asignación del lead al usuario.</summary>
    Task AsignarAsync(int idProspecto, string usuario);
    /// <summary>Acción rápida del Pipeline: cuenta los leads SIN ASIGNAR del tablero.</summary>
    Task<int> SinAsignarCountAsync(string? empOrigen = null);
    /// <summary>Sella la empresa de origen del lead.</summary>
    Task SellarEmpresaOrigenAsync(int idProspecto, string empresa);
}
