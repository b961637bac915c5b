/*
 * Declares the main TMS contract. Trips are saved, listed, fetched by id or reached through a
 * driver's phone. Expenses are added to a trip, approved, edited or deleted. State changes and
 * carta porte links sit beside a check that reports why a trip can't be edited. CalcularResumen
 * turns a trip and its already-loaded expenses into totals without a database call. Settings, the
 * route tariff table, client search and the dashboard complete the surface.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Lógica de negocio del TMS: viajes, gastos, márgenes, resumen y configuración.
/// </summary>
public interface ITmsService
{
    // ── Viajes ──
    Task<int> GuardarViajeAsync(TmsViaje v, string usuario);
    /// <summary>
    /// Both filters are optional: estado defaults to null and top to 200, so a bare call passes
    /// exactly those values.
    /// </summary>
    Task<List<TmsViaje>> ListarViajesAsync(string? estado = null, int top = 200);
    /// <summary>
    /// The nullable return lets a missing trip come back as null, so callers must check it before
    /// reading fields.
    /// </summary>
    Task<TmsViaje?> ObtenerViajeAsync(int id);
    /// <summary>
    /// Keyed by the driver's phone rather than an operator id, and nullable, so a phone with no
    /// matching trip can yield null.
    /// </summary>
    Task<TmsViaje?> ViajeActivoDeChoferAsync(string telefono);

    // ── App del chofer (WhatsApp) ──
    /// <summary>
    /// Viaje que el chofer debe ver. Segundo valor = true cuando se acaba de importar.
    /// </summary>
    Task<(TmsViaje? Viaje, bool Importado)> ResolverViajeChoferAsync(string telefono);
    /// <summary>
    /// Produces the list shape that CalcularResumen accepts, so a caller can read once and compute
    /// totals from the same list.
    /// </summary>
    Task<List<TmsGastoReal>> GastosDeViajeAsync(int viajeId);
    /// <summary>
    /// Receives the full expense object plus the acting user and returns an int as its only result.
    /// </summary>
    Task<int> AgregarGastoAsync(TmsGastoReal g, string usuario);
    /// <summary>
    /// A single call carries the decision either way through the aprobado flag, and the tuple gives
    /// a success flag and a message for the user.
    /// </summary>
    Task<(bool ok, string mensaje)> AprobarGastoAsync(int gastoId, bool aprobado, string usuario);
    /// <summary>Nombre vigente de un cliente por su id.</summary>
    Task<string> NombreClienteVivoAsync(long beid);

    // ── Edición / eliminación manual de gastos ──
    /// <summary>Corrige concepto, descripción, importe y fecha de un gasto.</summary>
    Task<(bool ok, string mensaje)> EditarGastoAsync(int gastoId, string concepto, string descripcion,
                                                     decimal importe, DateTime? fecha, string usuario);
    /// <summary>Elimina un gasto.</summary>
    Task EliminarGastoAsync(int gastoId);

    // ── Estado ──
    Task ActualizarEstadoAsync(int viajeId, string estado);
    /// <summary>Marca entregado/liquidado (forma de banderas); null si el viaje no existe.</summary>
    Task<EstadoViajeResultado?> ActualizarEstadoAsync(int viajeId, bool? entregado, bool? liquidado, bool forzado);

    /// <summary>
    /// Cambia el estado del viaje. Devuelve (ok, mensaje).
    /// </summary>
    Task<(bool ok, string mensaje)> CambiarEstadoAsync(int viajeId, string estado, bool puedeCerrar = true);

    // ── Vínculo manual de una carta porte ya timbrada ──
    /// <summary>Vincula manualmente un viaje con una carta porte ya timbrada.</summary>
    /// <param name="permitirCerrado">Permite el vínculo sobre un viaje ya cerrado.</param>
    Task<(bool Ok, string Mensaje, decimal MontoRemesa, bool YaEstabaOperado)>
        VincularCartaPorteAsync(int viajeId, string uuid, string folio, decimal monto,
            bool permitirMontoManual = true, bool permitirCerrado = false);

    /// <summary>
    /// Devuelve el motivo por el que el viaje no puede editarse; <c>null</c> si se permite.
    /// </summary>
    Task<string?> MotivoNoEditableAsync(int viajeId);

    /// <summary>
    /// Datos de un documento de carta porte por su número.
    /// Devuelve null si no existe.
    /// </summary>
    Task<CartaPorteDocInfo?> InfoDocumentoCartaPorteAsync(long documentId);

    /// <summary>
    /// Liga un viaje a la carta porte indicada. Devuelve (ok, mensaje).
    /// </summary>
    Task<(bool ok, string mensaje)> LigarDocumentoCartaPorteAsync(int viajeId, long documentId);

    /// <summary>
    /// Trae el estado del documento ligado al viaje y lo sincroniza en el viaje. Devuelve null
    /// si el viaje no está ligado o si no existe el documento.
    /// </summary>
    Task<CartaPorteDocInfo?> SincronizarCartaPorteDocumentoAsync(TmsViaje v);

    /// <summary>Viaje al que pertenece un gasto.</summary>
    Task<int?> ViajeDeGastoAsync(int gastoId);
    /// <summary>Datos mínimos de un gasto (para reusarlo tras un rechazo de duplicado).</summary>
    Task<TmsGastoReal?> GastoBasicoAsync(int gastoId);

    /// <summary>Operador por teléfono.</summary>
    Task<(int Id, string Nombre)?> OperadorPorTelefonoAsync(string telefono);
    /// <summary>Última unidad donde el operador tuvo gastos.</summary>
    Task<(int Id, string Placa)?> UltimaUnidadDeOperadorAsync(int operadorId);
    /// <summary>Unidad cuya placa aparezca dentro del texto. Null si ninguna coincide.</summary>
    Task<(int Id, string Placa)?> UnidadPorPlacaEnTextoAsync(string? texto);
    /// <summary>Reasigna la unidad del último gasto del operador.</summary>
    Task<int> ReasignarUnidadUltimoGastoAsync(int operadorId, int unidadId);
    /// <summary>Gastos de un operador aún sin viaje al que van.</summary>
    Task<List<TmsGastoReal>> GastosDeUnidadPendientesAsync(int operadorId);
    /// <summary>¿El teléfono corresponde a un operador ACTIVO?</summary>
    Task<bool> EsOperadorActivoAsync(string telefono);

    /// <summary>
    /// Totales / márgenes de un viaje con los <paramref name="gastos"/> ya leídos por el llamador,
    /// sin tocar la BD.
    /// </summary>
    TmsResumen CalcularResumen(TmsViaje v, List<TmsGastoReal> gastos, decimal tasaIva);

    // ── Configuración ──
    Task<TmsConfig> GetConfigAsync();
    /// <summary>
    /// The task returns no value, so GetConfigAsync is the way to read the stored settings back.
    /// </summary>
    Task GuardarConfigAsync(TmsConfig c, string usuario);

    // ── Tarifario (TMS_TarifaRuta) ──
    /// <summary>Match por (origen, destino) en TMS_TarifaRuta.</summary>
    Task<TmsTarifaMatch?> BuscarTarifaAsync(string origen, string destino,
        string? estadoOrigen = null, string? estadoDestino = null, int vehiculoSibuac = 0);

    /// <summary>Guarda una ruta del tarifario.</summary>
    Task<int> GuardarTarifaAsync(TmsTarifaRuta t, string usuario);

    /// <summary>Lista TMS_TarifaRuta.</summary>
    Task<List<TmsTarifaRuta>> ListarTarifasAsync();

    /// <summary>Inserta o actualiza la ruta (TMS_TarifaRuta).</summary>
    Task<int> GuardarTarifaCompletaAsync(TmsTarifaRuta t, string usuario);

    /// <summary>Elimina TMS_TarifaRuta.</summary>
    Task EliminarTarifaAsync(int id);

    /// <summary>
    /// Busca clientes por RFC o razón social, hasta <paramref name="max"/> resultados.
    /// </summary>
    Task<List<TmsClienteLite>> BuscarClientesAsync(string q, int max = 20);

    // ── Dashboard ──
    Task<TmsDashboard> DashboardAsync();

    // ── Ruta y tarifa de la Carta Porte ──
    Task<string?> ObtenerCodigoAgrupacionAsync(Microsoft.Data.SqlClient.SqlConnection cn, string cpOrigen, string cpDestino, string[] colonias);
    Task<HashSet<string>> ObtenerCpsAltaSierraAsync(Microsoft.Data.SqlClient.SqlConnection cn);
    Task<decimal?> ObtenerKmRutaAsync(Microsoft.Data.SqlClient.SqlConnection cn, string cpOrigen, string cpDestino);
}
