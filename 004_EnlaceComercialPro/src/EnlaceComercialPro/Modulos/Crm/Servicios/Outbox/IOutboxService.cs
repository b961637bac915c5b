/*
 * Declares the bulk email queue and its worker. A message enters through EncolarEmailAsync and is
 * reserved by TomarLotePendienteAsync. It leaves the reserved state through MarcarEnviadoAsync,
 * MarcarFalloAsync or MarcarSuprimidoAsync. RecuperarMensajesAtascadosAsync puts back anything
 * left reserved too long. Before sending, the worker calls EstaSuprimidoAsync, and opt-outs
 * recorded with RegistrarOptOutAsync feed that check.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Outbox;

/// <summary>
/// Cola <c>dbo.MensajesSalida</c> para envíos masivos
/// (campañas, cotizaciones PDF en lote, etc.). El worker consume el backlog,
/// envía uno por uno por SMTP, registra exitos/fallos con retries y respeta
/// el can-spam interno (<c>dbo.MensajesSalida_OptOut</c>).
///
/// Los envíos 1:1 transaccionales (reset password, notificación de Crédito,
/// alertas 360) NO pasan por aquí — siguen siendo síncronos vía
/// <c>MailKit</c> directo.
/// </summary>
public interface IOutboxService
{
    /// <summary>
    /// Returns the message id as a long, the same key the marking methods take; creadoPor is
    /// optional.
    /// </summary>
    Task<long> EncolarEmailAsync(EncolarEmailRequest req, string? creadoPor = null);

    /// <summary>
    /// HIGIENE §7.7.4: toma un lote de mensajes pendientes listos para procesar
    /// (EstadoEnvio=0 y ProximaTentativa &lt;= GETDATE()) y los marca como
    /// "procesando" (=2) en una sola transacción. La fila permanece reservada
    /// para este worker hasta que la pase a 1 (enviado), 3 (cancelado) o
    /// devuelva a 0 con backoff (reintento diferido).
    /// </summary>
    Task<IReadOnlyList<OutboxMensaje>> TomarLotePendienteAsync(int loteSize, CancellationToken ct);

    /// <summary>
    /// Moves a reserved message (state 2) to sent (state 1), one of the ways out of the reserved
    /// state.
    /// </summary>
    Task MarcarEnviadoAsync(long idMensaje);

    /// <summary>
    /// Sigue como "Pendiente" (EstadoEnvio=0) con un nuevo intento y la
    /// próxima tentativa planeada. Si <paramref name="definitivo"/> es true
    /// (suprimido o se agotaron los intentos) queda en Cancelado (=3) y se
    /// registra la razón.
    /// </summary>
    Task MarcarFalloAsync(long idMensaje, int nuevosIntentos, DateTime proxima,
                          string? error, bool definitivo);

    /// <summary>Devuelve a la cola los mensajes que llevan en "procesando" más que el
    /// umbral indicado. Devuelve cuántos recuperó.</summary>
    Task<int> RecuperarMensajesAtascadosAsync(TimeSpan stuckUmbral);

    /// <summary>HIGIENE §7.7.4: el worker pregunta:
    /// "¿este destino está en la lista de supresión interna?".</summary>
    Task<bool> EstaSuprimidoAsync(string email);

    /// <summary>
    /// HIGIENE §7.7.4: registra un opt-out interno. Idempotente por
    /// (Email, IdProspecto, Origen): si ya existe se actualiza
    /// <c>FechaOptOut</c> a la última vez.
    /// </summary>
    Task RegistrarOptOutAsync(string email, int? idProspecto, string? motivo,
                               string? origen, string? ip);

    Task MarcarSuprimidoAsync(long idMensaje);

    /// <summary>
    /// Records a tracking event for a message. url, ip and userAgent are optional, so only the id
    /// and tipo are required.
    /// </summary>
    Task RegistrarEventoAsync(long idMensaje, string tipo, string? url, string? ip, string? userAgent);
}
