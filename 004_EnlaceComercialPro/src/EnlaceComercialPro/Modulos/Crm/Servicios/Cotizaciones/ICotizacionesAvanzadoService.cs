/*
 * Declares quote features beyond basic CRUD: versioning, internal approval, public links and
 * unification. Approval splits evaluation from enforcement. EvaluarAprobacionAsync reports whether
 * approval is needed, with a version and a reason, and AplicarGateAprobacionAsync acts on it.
 * AprobarAsync or RechazarAsync close it with the reviewer's login and an optional comment.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

/// <summary>
/// Capacidades avanzadas de cotizaciones (HIGIENE §7.10E.0):
/// versionado por CotizacionMaestra, aprobación interna por reglas, links
/// públicos token+expiración para aceptar/rechazar sin login, y unificación
/// de varias cotizaciones en una sola (catalogada como DecisionTecnica §7.9-E).
///
/// Esta interfaz vive en Servicios/Cotizaciones, separada de ICotizacionesRepository.
/// </summary>
public interface ICotizacionesAvanzadoService
{
    // ---- Versionado ----
    Task<IEnumerable<VersionCotizacionDto>> ListarVersionesAsync(int idCotizacion);
    Task<int> CrearNuevaVersionAsync(int idCotizacion, CrearVersionReq req, string usuario);

    // ---- Aprobaciones internas ----
    Task<IEnumerable<AprobacionReglaDto>> ListarReglasAprobacionAsync();
    Task<(bool Requiere, string? Usuario, string? Email)> EvaluarAprobacionAsync(int idCotizacion);
    Task<bool> AplicarGateAprobacionAsync(int idCotizacion);
    /// <summary>
    /// Stores the effective discount percentage for a quote, the figure behind the discount gate.
    /// </summary>
    Task SetDescuentoEfectivoAsync(int idCotizacion, decimal descuentoPorcentaje);
    Task AprobarAsync(int idCotizacion, string usuario, string? comentario);
    Task<bool> RechazarAsync(int idCotizacion, string usuario, string? comentario);

    // ---- Links públicos ----
    Task<LinkPublicoCotizacionDto?> GenerarLinkPublicoAsync(int idCotizacion, bool regenerar = false);

    /// <summary>Registra la respuesta del cliente a una cotización pública (idempotente
    /// por (hash, accion) — anti doble-respuesta por recarga/re-post, HIGIENE nova-precios).</summary>
    Task RegistrarRespuestaPublicaAsync(int idCotizacion, string accion, string? nombre,
        string? ip, string? userAgent,
        string? hash, string? folio,
        decimal importe, bool consentimiento);

    /// <summary>
    /// The result is nullable, so a hash that matches no quote returns null and public pages must
    /// handle it.
    /// </summary>
    Task<CotizacionDetalle?> ObtenerPorHashAsync(string hash);

    // ---- Unificación (DecisionTecnica §7.9-E) ----
    Task<int> UnificarAsync(UnificarCotizacionesReq req, string usuario);
}
