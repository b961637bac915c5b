/*
 * Contract for per-user in-app notifications: sending, listing and counting unread items, marking
 * them read, purging old read ones, and per-user preferences. The single and batch send methods
 * share the same optional parameters, with severity defaulting to "INFO", so a batch send differs
 * only in taking a list of users.
 */
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public interface INotificacionesService
{
    Task<int> EnviarAsync(string usuario, string tipo, string titulo, string mensaje, string? url = null, string severidad = "INFO", string? entidadTipo = null, int? entidadId = null);
    Task<int> EnviarAVariosAsync(IEnumerable<string> usuarios, string tipo, string titulo, string mensaje, string? url = null, string severidad = "INFO", string? entidadTipo = null, int? entidadId = null);
    Task<IReadOnlyList<NotificacionDto>> ListarAsync(string usuario, bool soloNoLeidas = false, int limit = 50);
    Task<int> ContarNoLeidasAsync(string usuario);
    Task<bool> MarcarLeidaAsync(int idNotificacion, string usuario);
    Task<int> MarcarTodasLeidasAsync(string usuario);
    Task<int> PurgarLeidasAntiguasAsync(int dias = 90);
    Task<IEnumerable<NotificacionPreferenciaDto>> ObtenerPreferenciasAsync(string usuario);
    Task GuardarPreferenciaAsync(NotificacionPreferenciaDto pref);
}
