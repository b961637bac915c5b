/*
 * Builds the console lines for incoming messaging webhook payloads from a supplied timestamp, with
 * no state or side effects. CanalWebhook values tell the main channel from the IA mirror by log
 * name, by whether a summary is printed and by the "[IA] " prefix on arrival lines.
 * ReglasWhatsAppWebhook formats the arrival, discard and event lines. ResumenEvento walks an
 * already processed payload to count read and ingested messages and collect their chat ids, which
 * LineaEvento then embeds.
 */
using System.Text;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook;

/// <summary>
/// Construcción PURA (sin estado ni efectos) de la salida por consola del
/// webhook de WhatsApp.
/// </summary>
public sealed record CanalWebhook(string Bitacora, bool ConResumen, bool SiempreIa)
{
    /// <summary>Webhook principal: con resumen.</summary>
    public static readonly CanalWebhook Principal = new("ingreso", ConResumen: true, SiempreIa: false);

    /// <summary>Webhook espejo IA: sin resumen; cada línea de llegada lleva
    /// "[IA]" para distinguirla de la principal.</summary>
    public static readonly CanalWebhook Ia = new("messages_ia", ConResumen: false, SiempreIa: true);

    /// <summary>Etiqueta visual del canal.</summary>
    public string Etiqueta => SiempreIa ? "[IA]" : "messages";
}

public static class ReglasWhatsAppWebhook
{
    /// <summary>Tope de bytes del cuerpo del webhook.</summary>
    public const int MaxBytesCuerpo = 1_000_000;

    /// <summary>
    /// Línea de llegada del webhook: [HH:mm:ss.fff] [IA]? [123c].
    /// </summary>
    public static string LineaRecibido(DateTime ahora, int largo, CanalWebhook canal)
        => $"[{ahora:HH:mm:ss.fff}] {(canal.SiempreIa ? "[IA] " : "")}[{largo}c] PP Evo [JSON] Recibido";

    /// <summary>
    /// Línea de descarte con el número del remitente, terminada con la marca
    /// <see cref="Marca"/>.
    /// </summary>
    public static string LineaDescartado(DateTime ahora, string numero)
        => $"[{ahora:HH:mm:ss.fff} Evo] [PP Evo]: [JSON] ... [STOPPER-1 (estatus)] ... [{numero}] " + Marca;

    /// <summary>Marca final de las líneas de descarte y de evento.</summary>
    private const string Marca = "⚠ NEW ";

    /// <summary>
    /// Línea de consola con el resumen del payload ya procesado y la empresa.
    /// </summary>
    public static string LineaEvento(DateTime ahora, string resumen, string empresa)
        => $"[{ahora:HH:mm:ss.fff} Evo] {resumen} message (messages only) \"{empresa}\" " + Marca;

    /// <summary>
    /// Resumen del payload ya procesado: chats del payload, mensajes leídos y
    /// sus chats, mensajes ingeridos y sus chats.
    /// </summary>
    public static string ResumenEvento(JsonElement root)
    {
        int t = 0, n = 0;   // T = mensajes leídos · N = mensajes ingeridos
        // The sets drop duplicate chat ids, so a chat with three read messages appears once in its
        // list while t still counts three.
        var antes = new HashSet<string>();
        var leidosJid = new HashSet<string>();
        var ingeridosJid = new HashSet<string>();

        // A missing "data" or "message" property, a non-array value or a non-string id throws out
        // of the whole loop. The counts and sets gathered so far are kept, so the summary can be
        // partial.
        try
        {
            foreach (var item in root.GetProperty("data").EnumerateArray())
            {
                foreach (var chat in item.GetProperty("message").EnumerateArray())
                {
                    if (chat.TryGetProperty("remoteJid", out var jidChat))
                        antes.Add(jidChat.GetString() ?? "");

                    // A chat without "procesado" still appears in the first chat list but adds
                    // nothing to the read or ingested counts.
                    if (!chat.TryGetProperty("procesado", out var procesado)) continue;

                    if (procesado.TryGetProperty("leidos", out var leidos))
                    {
                        foreach (var leido in leidos.EnumerateArray())
                        {
                            t++;
                            // A read entry without "jid" is still counted in t. A null jid adds an
                            // empty entry to the set.
                            if (leido.TryGetProperty("jid", out var jidLeido))
                                leidosJid.Add(jidLeido.GetString() ?? "");
                        }
                    }

                    if (procesado.TryGetProperty("ingeridos", out var ingeridos))
                    {
                        foreach (var ingerido in ingeridos.EnumerateArray())
                        {
                            n++;
                            // Ingested entries take their chat id from "chat", not from "jid".
                            if (ingerido.TryGetProperty("chat", out var jidIngerido))
                                ingeridosJid.Add(jidIngerido.GetString() ?? "");
                        }
                    }
                }
            }
        }
        catch { /* tolerante: si viene en otro formato, no truena */ }

        // For example, one chat "a" with two reads from "a" and one ingest from "b" gives "Chats:
        // [a] Leídos: 2 Chats: [a] Ingeridos: 1 Chats: [b] Ajustado".
        return $"Chats: [{string.Join(", ", antes)}] Leídos: {t} Chats: [{string.Join(", ", leidosJid)}] Ingeridos: {n} Chats: [{string.Join(", ", ingeridosJid)}] Ajustado";
    }
}
