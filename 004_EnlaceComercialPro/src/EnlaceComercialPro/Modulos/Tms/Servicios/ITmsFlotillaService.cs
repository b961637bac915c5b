/*
 * Declares the fleet operations: vehicles and drivers each get list, read, save and retire
 * members, while the trip-level members attach a CCP destination, a vehicle and a driver to a trip
 * and then build the carta porte prefill from that trip. Retirement reports its outcome as text
 * rather than a flag.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Primitivas de negocio de la flotilla propia: unidades, operadores, el destino CCP
/// y la carta porte de un VIAJE.
/// </summary>
public interface ITmsFlotillaService
{
    // ── Unidades ──
    Task<List<TmsUnidad>> ListarUnidadesAsync(bool soloActivas = true);
    /// <summary>
    /// The nullable return lets an unknown vehicle id come back as null, so callers must check it
    /// before use.
    /// </summary>
    Task<TmsUnidad?> ObtenerUnidadAsync(int id);
    /// <summary>
    /// Takes the whole vehicle object; the int is the only value the save hands back.
    /// </summary>
    Task<int> GuardarUnidadAsync(TmsUnidad u);
    /// <summary>Retira la unidad. Devuelve null si se retiró, o el motivo si no.</summary>
    Task<string?> EliminarUnidadAsync(int id);

    // ── Operadores ──
    Task<List<TmsOperador>> ListarOperadoresAsync(bool soloActivas = true);
    /// <summary>
    /// Nullable like the vehicle lookup, so an unknown driver id can come back as null.
    /// </summary>
    Task<TmsOperador?> ObtenerOperadorAsync(int id);
    /// <summary>
    /// Takes the whole driver object and returns an int.
    /// </summary>
    Task<int> GuardarOperadorAsync(TmsOperador o);

    // ── Destino del viaje ──
    /// <summary>Ubicación destino del catálogo CCP. Null si no existe.</summary>
    Task<TmsUbicacionCcp?> ObtenerUbicacionCcpAsync(long ubicacionId);
    /// <summary>Fija (o, con null, limpia) el destino del viaje. Devuelve (ok, mensaje).</summary>
    Task<(bool ok, string mensaje)> AsignarUbicacionDestinoAsync(int viajeId, long? ubicacionId);
    /// <summary>Retira al chofer. Devuelve null si se retiró, o el motivo si no.</summary>
    Task<string?> EliminarOperadorAsync(int id);

    // ── Carta porte de un viaje ──
    /// <summary>Vincula la unidad y el operador del VIAJE. Devuelve (ok, mensaje).</summary>
    Task<(bool ok, string mensaje)> AsignarUnidadOperadorAsync(int viajeId, int? unidadId, int? operadorId);
    /// <summary>
    /// Arma los datos para pre-llenar el formulario de carta porte desde un viaje.
    /// Devuelve un objeto anónimo.
    /// </summary>
    Task<object> ArmarCartaPortePrefillAsync(int viajeId);
    /// <summary>
    /// Documentos que vencen dentro de <paramref name="dias"/> días.
    /// </summary>
    Task<List<TmsDocVence>> ListarDocsPorVencerAsync(int dias = 30);
    Task<(bool Ok, string? Error)> GuardarVehiculoAsync(Microsoft.Data.SqlClient.SqlConnection cn,
        EnlaceComercialPro.Modulos.Tms.Controllers.CartaPorteController.CpVehGuardarReq req);
}
