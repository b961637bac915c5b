/*
 * Written from its caller (SolicitudesCambioController): the names the staff screen uses, joined
 * to the staff operations of SolicitudesCambioService, and approval of a request that came through
 * the bot.
 */
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class SolicitudesCambioService
{
    public static Task<object> ListarAsync(string conn, int expedienteId) => ListaRhAsync(conn, expedienteId);

    public static Task<(string? ruta, string tipo, string nombre)> ComprobanteRutaAsync(string conn, int expedienteId, int id)
        => ComprobanteAsync(conn, expedienteId, id);

    public static Task<Resultado> TranscripcionAsync(string conn, int expedienteId, int id, string usuario)
        => CapturadoAsync(conn, expedienteId, id, usuario);

    /// <summary>Enlace de Capital Humano para el expediente: (enlace, null) o (null, motivo).</summary>
    public static Task<(string? enlace, string? error)> EnviarEnlaceDatosAsync(string conn, string empresa, int expedienteId, string usuario)
        => EnlaceRhAsync(conn, empresa, expedienteId, usuario);

    /// <summary>Origen de la solicitud en minúsculas ("bot" si llegó por el bot); null si no es del expediente.</summary>
    public static async Task<string?> TelefonoDelBotAsync(string conn, int expedienteId, int id)
    {
        await using var db = new SqlConnection(conn);
        await db.OpenAsync();
        if (!await SolicitudesDb.DisponibleAsync(db)) return null;
        var s = await SolicitudesDb.FilaAsync(db, id, null);
        return s != null && s.ExpedienteId == expedienteId ? s.Origen?.Trim().ToLowerInvariant() : null;
    }

    /// <summary>
    /// Aprueba en nombre del trabajador una solicitud que llegó por el bot: los datos siguen la
    /// aprobación normal. La foto de rostro se aprueba con RostroSolicitud.AprobarAsync de Asistencia
    /// (mismos argumentos), que aún no está en la compilación; mientras, AprobarAsync la rechaza (400).
    /// </summary>
    public static Task<Resultado> AprobarComoBotAsync(string conn, RostroServicio rostro, string carpeta,
        int expedienteId, int id, string usuario, string? confirmacion)
        => AprobarAsync(conn, expedienteId, id, confirmacion, usuario);
}
