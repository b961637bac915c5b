/*
 * Read-only support queries that feed search, dashboards, reports and the company 360 section.
 * Most methods take soloDe as an optional scope filter; the monthly snapshot count is the one
 * stated exception. Company methods all key on a CRM company Id, and several are batch calls that
 * fill many rows with one query.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

using EnlaceComercialPro.Modulos.Soporte.Modelos;

public interface ISoporteConsultasService
{
    /// <summary>
    /// Receives both a caller-built LIKE pattern and the raw term, so the caller decides where the
    /// wildcards go. topPorEntidad limits the rows for each entity searched, and soloDe and
    /// soloDePv are two separate optional scope filters.
    /// </summary>
    Task<IReadOnlyList<SoporteResultadoBusqueda>> BuscarAsync(
        string like, string termino, int topPorEntidad,
        string? soloDe, string? soloDePv);

    /// <summary>
    /// The summary and the per-state counts take the same optional soloDe, so a dashboard that
    /// passes one value to both gets matching figures.
    /// </summary>
    Task<SoporteResumenTickets> ResumenTicketsAsync(string? soloDe);
    Task<IReadOnlyList<SoporteConteoEstado>> TicketsPorEstadoAsync(string? soloDe);

    // Reportes
    Task<IEnumerable<object>> ReporteTicketsPorAgenteAsync(DateTime? desde, DateTime? hasta, string? soloDe);
    /// <summary>
    /// Report methods return untyped rows, so their column names exist only in the implementation;
    /// renaming one changes the shape callers receive, with no compile-time error.
    /// </summary>
    Task<IEnumerable<object>> ReporteTicketsPorNivelEstadoAsync(string? soloDe);
    /// <summary>
    /// diasUmbral is the look-ahead window, in days, for licences close to expiry.
    /// </summary>
    Task<IEnumerable<object>> ReporteLicenciasPorVencerAsync(int diasUmbral, string? soloDe);
    /// <summary>
    /// The average is nullable, so callers must handle the no-data case instead of reading it as
    /// zero.
    /// </summary>
    Task<decimal?> CsatPromedioAsync(int dias, string? soloDe);

    /// <summary>
    /// Conteos GLOBAL-ONLY (sin filtro soloDe) de HelpDesk_Ticket para el snapshot
    /// mensual de métricas.
    /// </summary>
    Task<(int Abiertos, int Cerrados)> ConteoTicketsSnapshotAsync(DateTime dia);

    /// <summary>IdProspecto del ticket (o null si no existe / no vinculado a prospecto).</summary>
    Task<int?> ProspectoDeTicketAsync(int idTicket);
    /// <summary>De los IdLicencia dados, devuelve los que pertenecen a algún prospecto de la misma empresa CRM del prospecto dado.</summary>
    Task<IReadOnlyList<int>> LicenciasDeLaEmpresaDelProspectoAsync(int idProspecto, IReadOnlyCollection<int> idsLicencia);

    /// <summary>
    /// El último correo ENTRANTE real por remitente, en una sola consulta batch.
    /// </summary>
    Task<IReadOnlyDictionary<string, DateTime>> UltimoCorreoRecibidoPorRemitenteAsync(IReadOnlyCollection<string> correos);

    // ---- Sección 360 (Empresa) ----

    /// <summary>Resumen de una empresa (cabecera de la sección 360 colapsada y de la fila de detalle de la pantalla completa).</summary>
    Task<SoporteResumenEmpresa?> ResumenEmpresaAsync(int idEmpresa);

    /// <summary>
    /// Cockpit de una empresa: contactos + problema activo + último + licencias en
    /// una sola llamada.
    /// </summary>
    Task<SoporteCockpitEmpresa?> CockpitEmpresaAsync(int idEmpresa);

    /// <summary>Valor + rentabilidad (ruta larga opcional de la sección 360).</summary>
    Task<SoporteValorEmpresa?> ValorEmpresaAsync(int idEmpresa);

    /// <summary>Licencias enlazadas a una empresa.</summary>
    Task<IEnumerable<object>> LicenciasDeEmpresaAsync(int idEmpresa);

    /// <summary>Pólizas enlazadas a una empresa.</summary>
    Task<IEnumerable<object>> PolizasDeEmpresaAsync(int idEmpresa);

    /// <summary>Tickets de una empresa.</summary>
    Task<IEnumerable<object>> TicketsDeEmpresaAsync(int idEmpresa);

    /// <summary>Conteo de licencias/pólizas enlazadas a una empresa en una sola consulta (batch de la fila de la pantalla completa).</summary>
    Task<(int Licencias, int Polizas)> ConteoLicenciasPolizasDeEmpresaAsync(int idEmpresa);

    /// <summary>Timeline de una empresa.</summary>
    Task<IReadOnlyList<EnlaceComercialPro.Modulos.Crm.Modelos.EventoTimeline>> TimelineEmpresaAsync(int idEmpresa, int limite);

    /// <summary>
    /// Empresas CRM con al menos una licencia que vence en ≤ N días. Batch único para
    /// poblar el chip LIC de las filas agrupadas de la pantalla completa.
    /// </summary>
    Task<IReadOnlyList<int>> EmpresasConLicenciaPorVencerAsync(int dias);
}
