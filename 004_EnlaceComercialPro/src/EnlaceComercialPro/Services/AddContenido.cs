/*
 * Turns a stored draft field into catalogue XML text. Text starting with '<' or '!' is returned
 * directly; anything else is base64-decoded, gunzipped when it carries the gzip header, decoded as
 * text and accepted only if it starts with '<'. Any failure returns null.
 */
using System.IO.Compression;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Helper para extraer catalogoXml de payloads persistidos en AdDrafts,
/// con descompresión base64→Gzip→UTF8.
/// </summary>
public static class AddContenido
{
    /// <summary>
    /// Extrae catalogoXml del contenido persistido en AdDrafts.Contenido_XML.
    /// Convenciones del campo: '&lt;' o '!' = XML directo,
    /// cualquier otro = base64 (opcionalmente Gzip) + UTF8.
    /// Retorna null si el contenido no es un catálogo o no se puede descomprimir.
    /// </summary>
    public static string? AXml(string content)
    {
        if (string.IsNullOrWhiteSpace(content)) return null;
        var data = content.Trim();
        // Only leading '!' characters are stripped, and this text is not checked further.
        if (data.StartsWith("<") || data.StartsWith("!"))
            return data.TrimStart('!');
        try
        {
            var bytes = Convert.FromBase64String(data);
            var decoded = bytes;
            // 0x1F 0x8B is the gzip signature; other payloads are used as raw bytes.
            if (bytes.Length > 2 && bytes[0] == 0x1F && bytes[1] == 0x8B)
            {
                using var ms = new MemoryStream(bytes);
                using var gz = new GZipStream(ms, CompressionMode.Decompress);
                using var msOut = new MemoryStream();
                gz.CopyTo(msOut);
                decoded = msOut.ToArray();
            }
            var decodedStr = System.Text.Encoding.UTF8.GetString(decoded);
            // If the bytes start with the UTF-16 little-endian byte-order mark (0xFF 0xFE), they are
            // read again as UTF-16 little-endian; a leading U+FEFF is then removed.
            if (decoded.Length >= 2 && decoded[0] == 0xFF && decoded[1] == 0xFE)
                decodedStr = System.Text.Encoding.Unicode.GetString(decoded);
            decodedStr = decodedStr.TrimStart('\ufeff').TrimStart('!');
            // TrimStart here only serves the check, so the returned string keeps any leading
            // whitespace.
            return decodedStr.TrimStart().StartsWith("<") ? decodedStr : null;
        }
        catch { return null; }
    }
}
