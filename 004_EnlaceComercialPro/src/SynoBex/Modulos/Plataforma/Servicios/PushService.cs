/*
 * Stores browser push subscriptions per user and sends notifications to them, signing each send
 * with a VAPID key pair kept in the push_vapid_config table. GetVapidPublicKeyAsync and
 * EnviarAsync both get the keys from CargarOAutogenerarVapidAsync, so the first caller on an empty
 * table generates and stores the pair. GuardarSubscripcionAsync upserts a subscription as active.
 * EnviarAsync reads a user's active subscriptions, pushes one JSON payload to each, then
 * deactivates those the push service reported as gone.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using WebPush;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public class PushService : IPushService
{
    private readonly IConexionMaestra db;
    private readonly IHttpClientFactory http;

    private const string subject = "mailto:soporte@notificaciones.example";

    public PushService(IConexionMaestra db, IHttpClientFactory http)
    {
        this.db = db;
        this.http = http;
    }

    public async Task<string> GetVapidPublicKeyAsync()
    {
        var v = await CargarOAutogenerarVapidAsync();
        return v.Public;
    }

    /// <summary>
    /// Returns the stored pair when both rows exist and are non-blank. Otherwise it generates a new
    /// pair, upserts both rows and reads them back.
    /// </summary>
    private async Task<(string Public, string Private)> CargarOAutogenerarVapidAsync()
    {
        using var cnn = db.AbrirMaestra();
        var filas = await cnn.QueryAsync<(string clave, string valor)>(
            "SELECT clave,valor FROM push_vapid_config WHERE clave IN ('public','private')");
        var d = filas.ToDictionary(x => x.clave, x => x.valor, StringComparer.OrdinalIgnoreCase);
        // Only the private key is trimmed before it is returned.
        if (d.TryGetValue("public", out var pub) && d.TryGetValue("private", out var priv) && !(string.IsNullOrWhiteSpace(pub) || string.IsNullOrWhiteSpace(priv)))
            return (pub, priv.Trim());
        var kp = VapidHelper.GenerateVapidKeys();
        var privFinal = kp.PrivateKey;
        try { privFinal = privFinal.Trim(); } catch { privFinal = kp.PrivateKey; }
        try
        {
            await cnn.ExecuteAsync(
                "INSERT INTO push_vapid_config(clave,valor) VALUES('public',@pub) ON DUPLICATE KEY UPDATE valor=VALUES(valor),actualizado=CURRENT_TIMESTAMP; " +
                "INSERT INTO push_vapid_config(clave,valor) VALUES('private',@priv) ON DUPLICATE KEY UPDATE valor=VALUES(valor),actualizado=CURRENT_TIMESTAMP;",
                new { pub = kp.PublicKey, priv = privFinal });
        }
        catch
        {
        }

        // Reading back makes the result whatever the table holds after the write. A key that is
        // still missing falls back to the newly generated value.
        var filas2 = await cnn.QueryAsync<(string clave, string valor)>(
            "SELECT clave,valor FROM push_vapid_config WHERE clave IN ('public','private')");
        var d2 = filas2.ToDictionary(x => x.clave, x => x.valor, StringComparer.OrdinalIgnoreCase);
        return (d2.GetValueOrDefault("public", kp.PublicKey), d2.GetValueOrDefault("private", kp.PrivateKey).Trim());
    }

    /// <summary>Guarda (upsert) la suscripción PushManager de un usuario.</summary>
    public async Task GuardarSubscripcionAsync(string usuario, string endpoint, string p256dh, string auth)
    {
        if (string.IsNullOrWhiteSpace(endpoint) || string.IsNullOrWhiteSpace(p256dh) || string.IsNullOrWhiteSpace(auth)) return;
        if (endpoint.Length > 2048 || !Uri.TryCreate(endpoint, UriKind.Absolute, out var epUri) || epUri.Scheme != Uri.UriSchemeHttps) return;
        using var cnn = db.AbrirMaestra();
        // On a duplicate unique key the existing row is moved to this user, takes the new keys and
        // is reactivated, so subscribing the same device again revives it.
        await cnn.ExecuteAsync(@"INSERT INTO push_subscripciones(usuario,endpoint,p256dh,auth,activo,creado,actualizado)VALUES(@usuario,@endpoint,@p256dh,@auth,1,now(),now())ON DUPLICATE KEY UPDATE usuario=VALUES(usuario),p256dh=VALUES(p256dh),auth=VALUES(auth),activo=1,actualizado=now()", new { usuario, endpoint, p256dh, auth });
    }

    /// <summary>Envía un push a TODAS las suscripciones activas de un usuario. Desactiva las que
    /// responden 404/410 (suscripción caducada).</summary>
    public async Task<(bool ok, string msg)> EnviarAsync(string usuario, string titulo, string cuerpo, string? url)
    {
        if (string.IsNullOrWhiteSpace(usuario)) return (false, "Usuario requerido");
        try
        {
            var (pubKey, privKey) = await CargarOAutogenerarVapidAsync();

            List<(int id, string endpoint, string p256dh, string auth)> subs;
            using (var cnn = db.AbrirMaestra())
            {
                subs = (await cnn.QueryAsync<(int id, string endpoint, string p256dh, string auth)>(
                    "SELECT id,endpoint,p256dh,auth FROM push_subscripciones WHERE usuario=@usuario AND activo=1;", new { usuario })).ToList();
            }

            // Having no active subscriptions counts as success, with an informational message in
            // the error slot.
            if (subs.Count == 0) return (true, "Sin suscripciones activas");

            var vapid = new VapidDetails(subject, pubKey, privKey);

            var wpc = new WebPushClient(http.CreateClient("WebPush"));
            // Every device gets the same payload, and a null url becomes the site root.
            var payload = JsonSerializer.Serialize(new { title = titulo, body = cuerpo, url = url ?? "/" });

            var errores = new List<int>();
            foreach (var s in subs)
            {
                try
                {
                    await wpc.SendNotificationAsync(new PushSubscription(s.endpoint, s.p256dh, s.auth), payload, vapid, default);
                }
                catch (WebPushException ex)
                {
                    // Only 404 and 410 mark a subscription for deactivation. Other send failures
                    // are skipped and the loop moves on to the next device.
                    var code = (int)ex.StatusCode;
                    if (code == 410 || code == 404) errores.Add(s.id); // suscripción ya no válida
                }
                catch
                {
                }
            }

            if (errores.Count > 0)
            {
                using var cnn2 = db.AbrirMaestra();
                // Dapper expands the id list into the IN clause, so all gone subscriptions are
                // switched off in one statement.
                await cnn2.ExecuteAsync("UPDATE push_subscripciones SET activo=0 WHERE id IN @ids;", new { ids = errores });
            }

            // Success means the loop finished, even if individual sends failed.
            return (true, null);
        }
        catch (Exception ex)
        {
            // Any other failure, including loading keys or reading subscriptions, is logged and
            // reported with a generic message.
            global::EnlaceSuite.Shared.Logs.LogControlador.Error("PUSH-SERVICE-ENVIAR", ex.ToString());
            return (false, "Error de servicio Push");
        }
    }
}
