/*
 * Declares asynchronous contracts for several CRM areas: licences, notifications, the email
 * outbox, pipeline, support policies and reports, each area in its own namespace. Callers depend
 * on these interfaces rather than on implementations. The outbox contract describes a queue cycle:
 * messages are enqueued, taken in batches, then marked as sent or as failed with a new attempt
 * count and next attempt time, and stuck messages can be recovered. Several write operations take
 * the acting user's name as a plain string alongside the request.
 */
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Licencias
{
    public interface ILicenciasRepository
    {
        Task<IEnumerable<Licencia>> ListarAsync(string? estatus, int? idEmpresa, string? texto);
        Task<Licencia?> GetAsync(int id);
        Task<int> GuardarAsync(LicenciaReq req, string usuario);
        Task EliminarAsync(int id);
        /// <summary>
        /// The threshold is a whole number of days, and the result uses the same Licencia model as
        /// listing.
        /// </summary>
        Task<IEnumerable<Licencia>> ProximasAVencerAsync(int diasUmbral);
    }
}

namespace EnlaceComercialPro.Services.Crm.Notificaciones
{
    public interface INotificacionesService
    {
        /// <summary>
        /// Only the user, type, title and message are required; severity defaults to "INFO", and
        /// the link and the related entity type and id may be left null.
        /// </summary>
        Task<int> EnviarAsync(string usuario, string tipo, string titulo, string mensaje, string? url = null, string severidad = "INFO", string? entidadTipo = null, int? entidadId = null);
        /// <summary>
        /// Takes the same optional arguments as the single-user send, so both sends can be called
        /// with one set of defaults.
        /// </summary>
        Task<int> EnviarAVariosAsync(IEnumerable<string> usuarios, string tipo, string titulo, string mensaje, string? url = null, string severidad = "INFO", string? entidadTipo = null, int? entidadId = null);
        /// <summary>
        /// Defaults return both read and unread notifications, capped at 50.
        /// </summary>
        Task<IReadOnlyList<NotificacionDto>> ListarAsync(string usuario, bool soloNoLeidas = false, int limit = 50);
        Task<int> ContarNoLeidasAsync(string usuario);
        /// <summary>
        /// Takes the user name as well as the notification id and returns a bool instead of
        /// throwing.
        /// </summary>
        Task<bool> MarcarLeidaAsync(int idNotificacion, string usuario);
        Task<int> MarcarTodasLeidasAsync(string usuario);
        Task<IEnumerable<NotificacionPreferenciaDto>> ObtenerPreferenciasAsync(string usuario);
        Task GuardarPreferenciaAsync(NotificacionPreferenciaDto pref);
    }
}

namespace EnlaceComercialPro.Services.Crm.Outbox
{
    public interface IOutboxService
    {
        Task<long> EncolarEmailAsync(EncolarEmailRequest req, string? creadoPor = null);
        /// <summary>
        /// This is the only member here that accepts a CancellationToken, so a polling worker can
        /// stop while it waits for a batch.
        /// </summary>
        Task<IReadOnlyList<OutboxMensaje>> TomarLotePendienteAsync(int loteSize, CancellationToken ct);
        Task MarcarEnviadoAsync(long idMensaje);
        /// <summary>
        /// The caller computes the new attempt count, the next attempt time and whether the failure
        /// is final, and passes them all in.
        /// </summary>
        Task MarcarFalloAsync(long idMensaje, int nuevosIntentos, DateTime proxima, string error, bool definitivo);
        /// <summary>
        /// The stuck threshold is a TimeSpan, and the result is an int count.
        /// </summary>
        Task<int> RecuperarMensajesAtascadosAsync(TimeSpan stuckUmbral);
    }
}

namespace EnlaceComercialPro.Services.Crm.Pipeline
{
    public interface IForecastService
    {
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.ForecastVendedorDto>> ForecastPorVendedorAsync(DateTime desde, DateTime hasta);
        /// <summary>
        /// Returns one DTO for one user, where the per-seller method returns a collection over the
        /// same date range.
        /// </summary>
        Task<EnlaceComercialPro.Models.Crm.ForecastVendedorDto> ForecastUsuarioAsync(string usuario, DateTime desde, DateTime hasta);
        /// <summary>
        /// Probabilities are keyed by stage name and are read as a whole, but are saved one stage
        /// at a time.
        /// </summary>
        Task<IDictionary<string, int>> GetProbabilidadesAsync();
        Task GuardarProbabilidadAsync(string etapa, int probabilidad);
    }

    public interface ILeadRoutingService
    {
        /// <summary>
        /// The result is a nullable string, so callers must handle the case where no one is
        /// assigned.
        /// </summary>
        Task<string?> AsignarAutomaticamenteAsync(int idProspecto);
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.RoutingReglaDto>> ListarReglasAsync();
        Task<int> GuardarReglaAsync(EnlaceComercialPro.Models.Crm.RoutingReglaDto req);
        Task EliminarReglaAsync(int idRegla);
    }

    public interface ILeadScoringService
    {
        /// <summary>
        /// The score result is nullable, so callers must check for null.
        /// </summary>
        Task<EnlaceComercialPro.Models.Crm.LeadScoreDto?> CalcularYGuardarAsync(int idProspecto);
        Task<int> RecalcularTodosAsync();
    }

    public interface IPipelineAvanzadoService
    {
        Task<int> CambiarEtapaAsync(int idProspecto, string nuevaEtapa, string usuario);
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.EtapaHistorialDto>> HistorialAsync(int idProspecto);
        Task<int> AccionMasivaAsync(EnlaceComercialPro.Models.Crm.BulkAccionReq req, string usuario);
    }
}

namespace EnlaceComercialPro.Services.Crm.Polizas
{
    public interface IPolizaPdfService
    {
        Task<byte[]> GenerarPdfAsync(int idPoliza);
        Task<string> RenderHtmlAsync(int idPoliza);
        /// <summary>
        /// Takes the received HMAC as a string and reports the match only as a bool.
        /// </summary>
        Task<bool> VerificarHmacAsync(int idPoliza, string hmacRecibido);
        /// <summary>
        /// The tuple returns an existence flag, the number and an untyped nullable data object.
        /// </summary>
        Task<(bool existe, string numero, object? data)> ObtenerResumenAsync(int idPoliza);
    }

    public interface IPolizasAvanzadoService
    {
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.PolizaMovimientoDto>> ListarMovimientosAsync(int idPoliza);
        /// <summary>
        /// The hour, renewal and adjustment operations share one shape: policy id, typed request
        /// and acting user, returning an int.
        /// </summary>
        Task<int> ConsumirHorasAsync(int idPoliza, EnlaceComercialPro.Models.Crm.ConsumirHorasReq req, string usuario);
        Task<int> RenovarAsync(int idPoliza, EnlaceComercialPro.Models.Crm.RenovarPolizaReq req, string usuario);
        Task<int> AjustarHorasAsync(int idPoliza, EnlaceComercialPro.Models.Crm.AjustarHorasReq req, string usuario);
        Task CambiarEstatusAsync(int idPoliza, string nuevoEstatus, string? motivo, string usuario);
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.PolizaSoporte>> ProximasAVencerAsync(int diasUmbral);
        Task<EnlaceComercialPro.Models.Crm.IngresosProyectadosDto> IngresosProyectadosAsync();
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.TicketVinculadoDto>> TicketsVinculadosAsync(int idPoliza);
    }

    public interface IPolizasCatalogoService
    {
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.PolizaPlanDto>> ListarAsync(bool soloActivos);
        Task<EnlaceComercialPro.Models.Crm.PolizaPlanDto?> GetAsync(int idPlan);
        Task<int> GuardarAsync(EnlaceComercialPro.Models.Crm.PolizaPlanDto req);
        Task EliminarAsync(int idPlan);
    }

    public interface IPolizasRepository
    {
        Task<IEnumerable<EnlaceComercialPro.Models.Crm.PolizaSoporte>> ListarAsync(string? estatus, int? idEmpresa);
        Task<EnlaceComercialPro.Models.Crm.PolizaSoporte?> GetAsync(int id);
        Task<int> GuardarAsync(EnlaceComercialPro.Models.Crm.PolizaReq req);
        Task EliminarAsync(int id);
    }
}

namespace EnlaceComercialPro.Services.Crm.Reportes
{
    public interface IReportesAvanzadosService
    {
        /// <summary>
        /// Both trend queries default to a 30-day window.
        /// </summary>
        Task<IEnumerable<TendenciaPuntoDto>> TendenciaPipelineAsync(int dias = 30);
        Task<IEnumerable<TendenciaPuntoDto>> TendenciaTicketsAsync(int dias = 30);
        Task<IEnumerable<FunnelEtapaDto>> FunnelConversionAsync(DateTime? desde, DateTime? hasta);
        Task<IEnumerable<TiempoEnEtapaDto>> TiempoEnEtapaAsync();
        /// <summary>
        /// The z-score cutoff is a decimal and defaults to 2.0, over a default 60-day window.
        /// </summary>
        Task<IEnumerable<AnomaliaDto>> AnomaliasProspectosAsync(int dias = 60, decimal zUmbral = 2.0m);
        /// <summary>
        /// Returns a nullable decimal, so callers must handle a null average.
        /// </summary>
        Task<decimal?> CsatPromedioAsync(int dias = 30);
        Task<int> GenerarSnapshotHoyAsync();
    }

    public interface IReportesCrmService
    {
        /// <summary>
        /// Every method here returns IEnumerable&lt;object&gt;, so the row shapes are not fixed by
        /// this contract.
        /// </summary>
        Task<IEnumerable<object>> PipelinePorVendedorAsync(DateTime? desde, DateTime? hasta);
        Task<IEnumerable<object>> GanadosPerdidosPorMesAsync(int meses = 12);
        Task<IEnumerable<object>> TicketsPorAgenteAsync(DateTime? desde, DateTime? hasta);
        Task<IEnumerable<object>> TicketsPorNivelEstadoAsync();
        Task<IEnumerable<object>> ActividadesPorTipoAsync(DateTime? desde, DateTime? hasta);
        Task<IEnumerable<object>> ForecastPorEtapaAsync();
        Task<IEnumerable<object>> LicenciasPorVencerAsync(int diasUmbral = 60);
    }
}
