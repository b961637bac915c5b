/*
 * Checks the recipient address, makes attachment names unique for the ZIP, and builds the mail
 * subject and HTML body as static functions over strings and records. ErrorDestino returns a
 * message instead of throwing, so only a null result means the address passed. NombresZip returns
 * one name per attachment in the order received.
 */
using System.Net;
using System.Net.Mail;
using System.Text;

namespace SynoBex.Modulos.Finanzas.Servicios;

/// <summary>
/// Las reglas de negocio del correo de Contra Recibo sin dependencia a
/// IFormFile, a SmtpRepositorio ni a la base de datos: la validación del
/// correo, la deduplicación de nombres del ZIP, el asunto y el HTML.
/// </summary>
public static class ReglasContraReciboCorreo
{
    /// <summary>
    /// Tope de adjuntos por envío.
    /// </summary>
    public const int MaxAdjuntos = 30;

    /// <summary>
    /// These constants hold the exact text callers return. MsgDemasiados spells out the same limit
    /// as MaxAdjuntos, so the two must change together.
    /// </summary>
    public const string MsgSinDestino = "Se requiere un correo de destino.";
    public const string MsgUnSoloDestino = "Capture un solo correo de destino.";
    public const string MsgDestinoInvalido = "El correo de destino no es válido.";
    public const string MsgDemasiados = "Demasiados archivos adjuntos (máximo 30).";
    public const string MsgNoEncontrado = "Contra Recibo no encontrado.";
    public const string MsgEnviado = "Contra Recibo y PDF enviados exitosamente.";
    public const string MsgError = "Error de Servidor: Error interno del servidor.";

    public static string MsgTipoNoPermitido(string nombre) =>
        $"Archivo '{nombre}': tipo no permitido (pdf, xml, png, jpg, gif, webp).";

    public static string MsgNoCoincide(string nombre) =>
        $"Adjunto '{nombre}' no coincide con ninguna parcialidad.";

    /// <summary>
    /// Un solo destinatario por envío; se devuelve el mensaje del rechazo o null.
    /// </summary>
    public static string? ErrorDestino(string? to)
    {
        // Null, empty and whitespace-only input all get the missing-recipient message before any
        // parsing.
        if (string.IsNullOrWhiteSpace(to)) return MsgSinDestino;

        var valor = to.Trim();
        // Any CR, LF, comma or semicolon is treated as more than one recipient, so a list never
        // reaches MailAddress.
        if (valor.IndexOfAny(['\r', '\n', ',', ';']) >= 0) return MsgUnSoloDestino;

        try
        {
            var direccion = new MailAddress(valor);
            if (!string.Equals(direccion.Address, valor, StringComparison.OrdinalIgnoreCase)
                || valor.Length > 320)
                return MsgDestinoInvalido;
        }
        catch (FormatException)
        {
            // A value MailAddress cannot parse gets the same invalid-address message instead of an
            // exception.
            return MsgDestinoInvalido;
        }

        return null;
    }

    /// <summary>
    /// El nombre queda libre o lleva un consecutivo antes de la extensión. Se
    /// guardan los nombres y no los archivos, por si dos adjuntos compartieran nombre.
    /// </summary>
    public static List<string> NombresZip(IEnumerable<(string Nombre, string Ext)> adjuntos)
    {
        // Names already handed out are compared ignoring case, so a.pdf and A.PDF count as the
        // same name.
        var usados = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        var resultado = new List<string>();

        foreach (var (nombre, ext) in adjuntos)
        {
            // Only the last path segment is kept, so a folder part in the supplied name never
            // reaches the ZIP entry.
            var candidato = Path.GetFileName(nombre);
            var contador = 2;
            // Add returns false for a taken name. The counter then starts at 2 and rises until a
            // candidate is free, so three files named a.pdf get a.pdf and then names numbered 2
            // and 3.
            while (!usados.Add(candidato))
            {
                candidato = $"{Path.GetFileNameWithoutExtension(nombre)} ({contador++}){ext}";
            }
            resultado.Add(candidato);
        }

        return resultado;
    }

    public static string Asunto(int id, string cliente) =>
        $"Contra Recibo #{id} - {cliente.Replace("\r", " ").Replace("\n", " ")}";

    /// <param name="mensaje">Solo entra si queda texto.</param>
    public static string Html(int id, string cliente, string mensaje, IEnumerable<Partida> partidas)
    {
        // The client name and message are HTML-encoded here, and each row's Folio and Fecha below,
        // so angle brackets and quotes in them show up as text.
        var clienteSafe = Esc(cliente);
        var mensajeSafe = Esc(mensaje ?? "");
        var totalGeneral = 0m;
        var tabla = new StringBuilder();

        foreach (var partida in partidas)
        {
            // The grand total adds the unrounded row totals and is rounded only by the 0.00
            // format, which uses the current culture's decimal separator.
            totalGeneral += partida.Total;
            tabla.Append($"<tr><td style='border:1px solid #ddd;padding:6px;'>{Esc(partida.Folio)}</td>"
                         + $"<td style='border:1px solid #ddd;padding:6px;'>{Esc(partida.Fecha)}</td>"
                         + $"<td style='border:1px solid #ddd;padding:6px;text-align:right;'>${partida.Total:0.00}</td></tr>");
        }

        return $@"<html><body style='font-family:Arial,sans-serif;font-size:14px;color:#333;'>
<p>Se envía el <b>Contra Recibo #{id}</b> a nombre de <b>{clienteSafe}</b>.</p>
{(string.IsNullOrWhiteSpace(mensaje) ? "" : $"<p>{mensajeSafe}</p>")}
<table style='border-collapse:collapse;border:1px solid #ddd;'>
<tr style='background:#004a8d;color:#fff;'><th style='padding:6px;'>Referencia</th><th style='padding:6px;'>Fecha</th><th style='padding:6px;'>Total</th></tr>
{tabla}<tr style='background:#f6f8fb;font-weight:bold;'><td colspan='2' style='border:1px solid #ddd;padding:6px;'>Total</td><td style='border:1px solid #ddd;padding:6px;text-align:right;'>${totalGeneral:0.00}</td></tr>
</table>
<p>El PDF se anexa a este correo.</p>
<p style='color:#777;font-size:12px;'>Este es un mensaje automático, por favor no lo respondas.</p></body></html>";
    }

    private static string Esc(string? s) => WebUtility.HtmlEncode(s);

    public sealed record Partida(string Folio, string Fecha, decimal Total);
}
