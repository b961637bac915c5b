using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Procesa un adjunto (imagen/PDF) asociado a un viaje: lo persiste bajo
/// wwwroot/uploads/tms y, si es un comprobante fiscal, lo audita con IA y crea/actualiza
/// el gasto. Reutilizado por el módulo Agente (WhatsApp) y por la captura app (PWA del chofer).
/// </summary>
public interface ITmsAdjuntoService
{
    /// <summary>Procesa el adjunto y devuelve el gasto (creado o existente) más la auditoría. Sin
    /// <paramref name="caption"/> es la captura por bot/IA: idempotencia estricta y categorías heurísticas.
    /// Con caption es la captura guiada del chofer: permite repetir gastos y usa las categorías del chofer.</summary>
    Task<TmsAdjuntoResultado> ProcesarViajeAsync(
        int viajeId, byte[] bytes, string mime, string nombre, string origen,
        string? choferTel, string? usuario, string? caption = null);

    /// <summary>Como <see cref="ProcesarViajeAsync(int,byte[],string,string,string,string?,string?,string?)"/>,
    /// pero registra el gasto bajo el <paramref name="operadorId"/>/<paramref name="unidadId"/> indicados.
    /// Nulos ⇒ comportamiento por defecto.</summary>
    Task<TmsAdjuntoResultado> ProcesarViajeAsync(
        int viajeId, byte[] bytes, string mime, string nombre, string origen,
        string? choferTel, string? usuario, string? caption, int? operadorId, int? unidadId);

    /// <summary>Ruta web + nombre de archivo + ruta en disco de un gasto con comprobante propio (null si no lo tiene).</summary>
    Task<(string ruta, string contenido, string nombre)?> ResolverArchivoAsync(int gastoId);

    /// <summary>Elimina el gasto y, si corresponde, su archivo del disco.</summary>
    Task EliminarGastoAsync(int gastoId);

    /// <summary>Captura directa de un comprobante enviado por el chofer por WhatsApp.
    /// Devuelve (capturado, aviso).</summary>
    Task<(bool Ok, string Aviso)> ProcesarParaChoferAsync(
        string telefono, byte[] bytes, string mime, string nombre, string? caption);
}
