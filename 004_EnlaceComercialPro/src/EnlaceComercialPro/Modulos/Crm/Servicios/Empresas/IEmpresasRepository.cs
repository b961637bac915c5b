/*
 * Declares the main company repository: filtered listing, single and 360 reads, save, RFC lookups
 * and conflict checks, soft delete with a pre-check, an access check and read-only aggregates for
 * the 360 page. Deletion takes two steps: ValidarEliminarAsync says whether the company may go and
 * why not, and only then should EliminarAsync run, since it takes nothing but the id.
 * TieneAccesoAsync guards reads such as GetAsync that carry no operator filter.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

public interface IEmpresasRepository
{
    /// <summary>
    /// All six filters are nullable and the last three default to null, so the shortest call passes
    /// only texto, sector and estatus.
    /// </summary>
    Task<IEnumerable<Empresa>> ListarAsync(
        string? texto, string? sector, string? estatus, string? soloDe = null,
        string? empresaOrigen = null, string? territorio = null);

    /// <summary>
    /// Territorios reales leídos de DB_ComercialEmpresa.dbo.Territorios
    /// (en vivo, nunca tabla CRM). Devuelve (IdTerritorio, Territorio) para que la UI
    /// renderice un select poblado en vez de DropDownList vacío.
    /// </summary>
    Task<IEnumerable<object>> ListarTerritoriosAsync();

    /// <summary>
    /// The result is nullable, so an unknown id returns null.
    /// </summary>
    Task<Empresa?> GetAsync(int id);

    /// <summary>
    /// Agrega al objeto Empresa.Vista360 los datos cruzados entre:
    /// (1) Prospectos hermanos vinculados vía NuevaSolucion_CRM_Prospecto_Maestro,
    /// (2) ActualizacionesDistribuidores via IdVersion,
    /// (3) Logs de cambios sobre versiones.
    /// Llamada bajo demanda (no se hace en GetAsync porque pesaría 6 queries por visualización).
    /// </summary>
    Task<EmpresaVista360> GetVista360Async(int idEmpresa);

    /// <summary>
    /// Returns an int; usuario is nullable here.
    /// </summary>
    Task<int> GuardarAsync(EmpresaReq req, string? usuario);
    /// <summary>
    /// Returns null when no company has that RFC. ConflictoRfcAsync refines the same lookup by also
    /// saying whether the match belongs to another owner.
    /// </summary>
    Task<int?> BuscarIdPorRfcAsync(string rfc);

    /// <summary>
    /// Distingue errores de carátula master. Devuelve la empresa "dueña" del RFC
    /// (otra distinta a idEmpresa si idEmpresa != null) + un flag esDeOtroCliente cuando el
    /// registro que ganó el match pertenece a otro CreadoPor (operador distinto del actual).
    /// IdEmpresaConflictiva == null si no hay conflicto.
    /// </summary>
    Task<(int? IdEmpresa, bool EsEditor)>
        ConflictoRfcAsync(int? idEmpresa, string rfc, string? soloDe);

    /// <summary>
    /// Borrado lógico — SET Activo=0. Las carátulas master y subcentros
    /// quedan inactivas, se mantienen para auditoría pero no aparecen en las listas
    /// ni en el selector de matriz.
    /// </summary>
    Task EliminarAsync(int id);

    /// <summary>
    /// Valida si una empresa puede eliminarse y
    /// devuelve fotografía de impacto (prospectos/contactos/versiones
    /// vinculadas + hijas + responsables separados). Si puede=false, `motivo`
    /// describe el bloqueo.
    /// </summary>
    Task<(bool OK, string? Detalle)> ValidarEliminarAsync(int id);

    /// <summary>True si el operador (soloDe) tiene prospectos vinculados a la empresa vía el puente.
    /// soloDe null = admin = acceso total (anti-fuga).</summary>
    Task<bool> TieneAccesoAsync(int idEmpresa, string? usuario);

    // --- 360 de lectura ---
    // Vínculos confirmados (IEmpresaResolver) agregados por empresa: licencias,
    // cotizaciones y pólizas. SOLO LECTURA; do-no-harm: no consume ni genera nada.
    Task<IEnumerable<object>> LicenciasDeAsync(int idEmpresa);
    /// <summary>
    /// Like LicenciasDeAsync, returns untyped object rows, so callers serialise them rather than
    /// bind them to a model.
    /// </summary>
    Task<IEnumerable<object>> CotizacionesDeAsync(int idEmpresa);
    Task<IEnumerable<object>> PolizasDeAsync(int idEmpresa);
    /// <summary>
    /// Same read-only, object-row shape as the other per-company aggregates above.
    /// </summary>
    Task<IEnumerable<object>> TicketsDeAsync(int idEmpresa);

    // --- Remate visual del 360 ---
    /// <summary>Cifras del encabezado comercial (negocios activos, en curso y ganado).</summary>
    Task<CockpitDto> CockpitDeAsync(int idEmpresa);

    /// <summary>La misma métrica de valor comercial que la red de cuentas
    /// (<see cref="EnlaceComercialPro.Modulos.Crm.Servicios.Cuentas.IRedCuentasService.GetDetalleAsync"/>)
    /// calcula sobre el árbol jerárquico — un solo cálculo, dos lecturas de la misma verdad.
    /// Usado para atenuar la tarjeta "CRM" de la ficha SQL mientras el uso está en cero por historia.</summary>
    Task<ValorClienteDto> ValorCrmDeAsync(int idEmpresa);
}
