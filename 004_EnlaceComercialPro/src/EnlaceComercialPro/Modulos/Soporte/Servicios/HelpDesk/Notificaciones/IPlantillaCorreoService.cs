/*
 * Mail template contract. Admins list and save templates, senders call DebeEnviarAsync before
 * queueing and then RenderAsync, and Preview renders unsaved text synchronously without sending
 * anything.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Notificaciones;

/// <summary>
/// Plantillas de correo del HelpDesk, editables sin deploy.
/// </summary>
public interface IPlantillaCorreoService
{
    /// <summary>Variables disponibles por evento — para la ayuda de la pantalla.</summary>
    IReadOnlyList<EventoCorreoInfo> CatalogoEventos { get; }

    /// <summary>
    /// empresa is optional here and in rendering, so templates can be scoped to a company.
    /// </summary>
    Task<List<PlantillaCorreoAdmin>> ListarAdminAsync(string? empresa = null);
    /// <summary>
    /// Returns a message alongside the flag, so the admin screen can show the outcome of a save.
    /// </summary>
    Task<(bool ok, string? error)> GuardarAdminAsync(PlantillaCorreoGuardarDto dto);

    /// <summary>Renderiza evento + modelo → (asunto, cuerpo HTML de contenido). Null si falla el parseo.</summary>
    Task<(string Asunto, string Cuerpo)?> RenderAsync(string evento, object modelo, string? empresa = null);

    /// <summary>¿Hay una regla activa para este evento? El servicio de correo lo consulta antes de encolar.</summary>
    Task<bool> DebeEnviarAsync(string evento, string? empresa = null);

    Task<bool> EsCierreManualAsync();

    /// <summary>Preview sin enviar: asunto+cuerpo final.</summary>
    (bool ok, string? error, string asunto, string cuerpo) Preview(string evento, string asunto, string cuerpoHtml);
}
