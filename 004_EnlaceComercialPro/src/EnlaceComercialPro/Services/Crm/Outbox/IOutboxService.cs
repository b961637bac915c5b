namespace EnlaceComercialPro.Services.Crm.Outbox;

/// <summary>
/// Storage side of the outbox. Rows move PENDIENTE → ENVIANDO → ENVIADO, or back to PENDIENTE on
/// failure, until they end FALLIDO.
/// </summary>
public interface IOutboxService
{
    /// <summary>Encola un email para entrega asíncrona. Inserta en su propia transacción.</summary>
    Task<long> EncolarEmailAsync(EncolarEmailRequest req, string? creadoPor = null);

    /// <summary>Para el dispatch worker: lee la siguiente porción y la marca ENVIANDO atómicamente.</summary>
    Task<IReadOnlyList<OutboxMensaje>> TomarLotePendienteAsync(int loteSize, CancellationToken ct);

    /// <summary>
    /// Sets the row to ENVIADO and stamps FechaEnvio.
    /// </summary>
    Task MarcarEnviadoAsync(long idMensaje);
    Task MarcarFalloAsync(long idMensaje, int nuevosIntentos, DateTime proxima, string error, bool definitivo);
    /// <summary>
    /// Returns the number of ENVIANDO rows put back to PENDIENTE.
    /// </summary>
    Task<int> RecuperarMensajesAtascadosAsync(TimeSpan stuckUmbral);
}
