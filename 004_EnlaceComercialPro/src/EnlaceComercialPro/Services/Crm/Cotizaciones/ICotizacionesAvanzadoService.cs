/*
 * Extends quotes with versions, approval rules and decisions, public links read back by hash, and
 * merging several quotes into one. EvaluarAprobacionAsync returns whether approval is required,
 * plus an optional level and reason. AprobarAsync and RechazarAsync record the user and an
 * optional comment.
 */
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Cotizaciones;

public interface ICotizacionesAvanzadoService
{
    // Versiones
    Task<IEnumerable<VersionCotizacionDto>> ListarVersionesAsync(int idCotizacion);
    Task<int> CrearNuevaVersionAsync(int idCotizacion, CrearVersionReq req, string usuario);

    // Aprobaciones
    Task<IEnumerable<AprobacionReglaDto>> ListarReglasAprobacionAsync();
    Task<(bool requiere, string? nivel, string? motivo)> EvaluarAprobacionAsync(int idCotizacion);
    Task AprobarAsync(int idCotizacion, string usuario, string? comentario);
    Task RechazarAsync(int idCotizacion, string usuario, string? comentario);

    // Link público
    Task<LinkPublicoCotizacionDto> GenerarLinkPublicoAsync(int idCotizacion);
    Task<CotizacionDetalle?> ObtenerPorHashAsync(string hash);

    // Unificar cotizaciones
    Task<int> UnificarAsync(UnificarCotizacionesReq req, string usuario);
}
