/*
 * Sends an in-app notice about a mailbox import result to the admin users of the owning centre. It
 * resolves the notification service and configuration from a new scope, reads the centre id and
 * the admin list over one SQL connection, and shortens the title and body to the notice limits
 * before sending. When a service, the connection string or any recipient is missing, the call just
 * returns; exceptions are caught and logged as a warning.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>
/// Avisos in-app para el buzón OC, enviados a los admins del centro de la
/// empresa-centro configurada tras cada ingesta del buzón.
/// </summary>
public static class BuzonOCAvisos
{
    /// <summary>
    /// Passed to EnviarAVariosAsync as the type tag of every notice sent from here.
    /// </summary>
    public const string Tipo = "BUZON_OC";

    /// <summary>
    /// Avisa del resultado de una ingesta del buzón a los admins del centro
    /// propietario de la empresa-centro configurada. Nunca lanza: cualquier
    /// fallo de resolución/aviso se registra y se ignora (la ingesta ya está
    /// guardada de todas formas).
    /// </summary>
    public static async Task AvisarAsync(IServiceProvider sp, string empresaId,
        string titulo, string mensaje, string severidad = "INFO")
    {
        try
        {
            // Scope propio: AvisarAsync recibe el IServiceProvider RAÍZ (callback
            // background de la ingesta) y los servicios scoped no se pueden
            // resolver del root. Se crea un scope aquí y se resuelve TODO desde él.
            using var scope = sp.CreateScope();
            var notif = scope.ServiceProvider.GetService<INotificacionesService>();
            var cfg = scope.ServiceProvider.GetService<IConfiguration>();
            // A missing registration ends the call with no log entry, because only exceptions
            // reach the warning below.
            if (notif == null || cfg == null) return;

            var csVentas = cfg.GetConnectionString("VentasConnection");
            if (string.IsNullOrWhiteSpace(csVentas)) return;

            List<string> admins;
            await using (var cn = new SqlConnection(csVentas))
            {
                await cn.OpenAsync();
                var centroId = await BuzonCorreoRepository.ObtenerCentroIdAsync(cn);
                // Blank entries are dropped and duplicates are compared case-insensitively, so
                // "ADMIN1" and "admin1" count once. The list is then capped at MaxDestinatarios.
                admins = (await BuzonCorreoScopeQuery.CoreoUsuariosAdminActivosAsync(cn, centroId, empresaId))
                    .Where(x => !string.IsNullOrWhiteSpace(x))
                    .Distinct(StringComparer.OrdinalIgnoreCase)
                    .Take(AvisosTipos.MaxDestinatarios)
                    .ToList();
            }
            if (admins.Count == 0) return;

            if (titulo.Length > AvisosTipos.MaxTitulo) titulo = titulo[..AvisosTipos.MaxTitulo];
            // The body keeps MaxCuerpo-1 characters plus an ellipsis, so it ends exactly MaxCuerpo
            // long; if MaxCuerpo were 10, a 15-character body would become 9 characters plus "…".
            // The title is cut with no marker.
            if (mensaje.Length > AvisosTipos.MaxCuerpo) mensaje = mensaje[..(AvisosTipos.MaxCuerpo-1)] + "…";
            await notif.EnviarAVariosAsync(admins, AvisosTipos.Sistema, titulo, mensaje, Tipo, severidad);
        }
        catch (Exception ex)
        {
            // Tolerante por contrato pero NO silencioso de cara al log.
            try
            {
                // The logger comes from the root provider because the scope was already disposed
                // when the try block exited. The nested try keeps a logging failure from escaping.
                var lf = sp.GetService<ILoggerFactory>();
                lf?.CreateLogger("BuzonOCAvisos")
                  .LogWarning(ex, "AvisarAsync falló (empresaId={empresaId}); conviene revisar por qué no llegó el aviso.", empresaId);
            }
            catch { /* nunca lanzar desde el logging */ }
        }
    }
}
